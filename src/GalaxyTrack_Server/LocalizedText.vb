Namespace GalaxyTrack_Server.Text
''' <summary>
''' The texts of the system manager.
''' </summary>
Public NotInheritable Class LocalizedText
    Private Sub New()
    End Sub

    Public NotInheritable Class SysMgr_Name
        Public Const NAME As String = "System Manager"
    End Class

    ''' <summary>
    ''' The names of the primary and the fallback database.
    ''' </summary>
    Public NotInheritable Class SysMgr_Database
        Public Const GALAXY As String = "GalaxyTrack"
        Public Const MS_PAS As String = "IxreLia"
    End Class

    Public NotInheritable Class SysMgr_InitManager
        Public Const STARTING As String = "System Manager starting"
    End Class

    Public NotInheritable Class SysMgr_ShutdownManager
        Public Const ENDING As String = "System Manager ending"
    End Class
End Class
End Namespace
