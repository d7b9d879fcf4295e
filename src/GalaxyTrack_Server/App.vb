' Exposes one shared StationConfiguration, filled with defaults and then loaded the first time App
' is used.
Namespace GalaxyTrack_Server
Public Class App
    Shared Sub New()
        Configuration.SetDefaults()
        Configuration.Initialize(Nothing, Nothing, Nothing)
    End Sub

    Public Shared Configuration As StationConfiguration = New StationConfiguration()

End Class
End Namespace
