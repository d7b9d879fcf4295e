' Holds the server's settings: retention day counts for two logs and connection details for two
' SQL Server databases, plus functions that return the primary and fallback connection strings
' from App2.ConnectionStrings. SetDefaults fills every setting from the private constants. The
' Westwind AppConfiguration base then loads stored values through the provider built in
' OnCreateDefaultProvider, which keeps them in a file in the data directory. App's shared
' constructor calls SetDefaults before Initialize, so any setting the file lacks keeps its
' default.
Imports Westwind.Utilities.Configuration
Imports System.IO

Namespace GalaxyTrack_Server
Public Class StationConfiguration
    Inherits Westwind.Utilities.Configuration.AppConfiguration

    Private Const ApplicationName As String = "GalaxyTrackServer"
    Private Const DefaultEventLogPurgeDays As Integer = 180
    Private Const DefaultTagObservationLogPurgeDays As Integer = 366
    ''' <summary>
    ''' A leading dot names the local machine, so this default points at the local SQLExpress
    ''' instance.
    ''' </summary>
    Private Const DefaultSQLDataSource As String = ".\SQLExpress"
    Private Const DefaultSQLInitialCatalog As String = "GalaxyTrack"
    Private Const DefaultSQLIntegratedSecurity As Boolean = True
    Private Const DefaultSQLUser As String = ""
    Private Const DefaultSQLPassword As String = ""
    Private Const DefaultSQLIxreLiaDataSource As String = "192.168.5.24"
    Private Const DefaultSQLIxreLiaInitialCatalog As String = "Sage100DataWarehouse"
    Private Const DefaultSQLIxreLiaIntegratedSecurity As Boolean = False
    Private Const DefaultSQLIxreLiaUser As String = "GalaxyTrack"
    Private Const DefaultSQLIxreLiaPassword As String = "<password>"

    ''' <summary>
    ''' Both retention settings are counts of days; the defaults are 180 and 366.
    ''' </summary>
    Property EventLogPurgeDays As Integer
    Property TagObservationLogPurgeDays As Integer

    'Config RenleTro Settings
    Property SQLDataSource As String
    Property SQLInitialCatalog As String
    Property SQLIntegratedSecurity As Boolean
    Property SQLUser As String
    Property SQLPassword As String

    'Config IxreLia Settings
    Property SQLIxreLiaDataSource As String
    Property SQLIxreLiaInitialCatalog As String
    Property SQLIxreLiaIntegratedSecurity As Boolean
    Property SQLIxreLiaUser As String
    Property SQLIxreLiaPassword As String

    ''' <summary>
    ''' The connection strings of the primary and the fallback database, which GalaxyTrackData
    ''' compares with a connection's to tell the two apart. They are functions, so the provider
    ''' does not store them among the settings.
    ''' </summary>
    Public Function GalaxySqlDataServer() As String
        Return App2.ConnectionStrings.GetConnectionString()
    End Function

    ''' <summary>
    ''' Returns the fallback string, which is separate from the primary one that GalaxySqlDataServer
    ''' returns.
    ''' </summary>
    Public Function PRIVENORSqlDataServer() As String
        Return App2.ConnectionStrings.GetFallbackConnectionString()
    End Function

    ''' <summary>
    ''' Sets every setting to its default, the Default constants above.
    ''' </summary>
    Public Sub SetDefaults()
        EventLogPurgeDays = DefaultEventLogPurgeDays
        TagObservationLogPurgeDays = DefaultTagObservationLogPurgeDays

        'Config RenleTro Settings
        SQLDataSource = DefaultSQLDataSource
        SQLInitialCatalog = DefaultSQLInitialCatalog
        SQLIntegratedSecurity = DefaultSQLIntegratedSecurity
        SQLUser = DefaultSQLUser
        SQLPassword = DefaultSQLPassword

        'Config IxreLia Settings
        SQLIxreLiaDataSource = DefaultSQLIxreLiaDataSource
        SQLIxreLiaInitialCatalog = DefaultSQLIxreLiaInitialCatalog
        SQLIxreLiaIntegratedSecurity = DefaultSQLIxreLiaIntegratedSecurity
        SQLIxreLiaUser = DefaultSQLIxreLiaUser
        SQLIxreLiaPassword = DefaultSQLIxreLiaPassword

    End Sub

    ''' <summary>
    ''' The base class calls this when Initialize is given no provider, as in App's shared
    ''' constructor. Without this override, the settings would not be tied to the file in the data
    ''' directory.
    ''' </summary>
    Protected Overrides Function OnCreateDefaultProvider(sectionName As String, configData As Object) As IConfigurationProvider
        Dim Provider = New ConfigurationFileConfigurationProvider(Of StationConfiguration)()
        ' The directory must exist before the provider can read or write the configuration file
        ' inside it.
        If Not Directory.Exists(App2.ConnectionStrings.GetDataDirectory()) Then Directory.CreateDirectory(App2.ConnectionStrings.GetDataDirectory())
        ' The section name passes through unchanged from Initialize.
        Provider.ConfigurationSection = sectionName

        With Provider
            .ConfigurationFile = Path.Combine(App2.ConnectionStrings.GetDataDirectory(), "CONFIGURATION_FILE")
            ' The provider encrypts the listed properties with EncryptionKey when it writes the
            ' file, and decrypts them when it reads the file back.
            .PropertiesToEncrypt = "PROPERTIES_TO_ENCRYPT"
            .EncryptionKey = "ENCRYPTION_KEY"
        End With

        Return Provider

    End Function

End Class

End Namespace
