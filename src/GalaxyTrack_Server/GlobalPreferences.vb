Namespace GalaxyTrack_Server
''' <summary>
''' Which of the service's databases are in use: both, the primary and the fallback one.
''' </summary>
Public NotInheritable Class GlobalPreferences
    Private Sub New()
    End Sub

    Public Shared ReadOnly Property GalaxySQL As New DatabasePreference
    Public Shared ReadOnly Property MSPASSql As New DatabasePreference

    Public Class DatabasePreference
        Public ReadOnly Property Enabled As Boolean = True
    End Class
End Class
End Namespace
