Namespace GalaxyTrack_Server
Partial Public Class StationConfiguration
    ''' <summary>
    ''' The code gives the list of settings to encrypt as the placeholder PROPERTIES_TO_ENCRYPT.
    ''' The provider refuses a list that names no member, so this member bears that name. It
    ''' holds nothing, so nothing is encrypted and the passwords stay as the settings file gives
    ''' them. Private, so the provider does not store it as a setting.
    ''' </summary>
    Private PROPERTIES_TO_ENCRYPT As String
End Class
End Namespace
