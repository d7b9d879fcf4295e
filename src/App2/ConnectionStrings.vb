' Produces SQL Server connection strings from the application's configuration settings, and a
' per-machine data directory path. The two connection-string functions are independent and build a
' fresh string on every call: one reads the SQL settings and the other reads the SQLIxreLia
' settings. The directory path is worked out on first use and then reused for the rest of the
' process.
Imports System.Data.SqlClient
Imports System.IO

Namespace App2
    Friend Module ConnectionStrings

        Friend Function GetDataDirectory() As String
            ' Static keeps the computed path across calls, so later calls return the cached value
            ' without reading My.Application.Info again.
            Static dataDirectory As String = Nothing
            If dataDirectory Is Nothing Then
                dataDirectory = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
                ' Trim removes invalid file-name characters only from the ends of the company and
                ' product names, not from their middle. For example, with common data at
                ' C:\ProgramData, a company name X and a product name Y give C:\ProgramData\X\Y.
                dataDirectory = Path.Combine(dataDirectory, My.Application.Info.CompanyName.Trim(Path.GetInvalidFileNameChars()))
                dataDirectory = Path.Combine(dataDirectory, My.Application.Info.ProductName.Trim(Path.GetInvalidFileNameChars()))
            End If
            Return dataDirectory
        End Function

        Friend Function GetConnectionString() As String
            Dim connectionStringBuilder As New SqlConnectionStringBuilder()
            connectionStringBuilder.ApplicationName = My.Application.Info.ProductName
            connectionStringBuilder.ConnectTimeout = 30
            connectionStringBuilder.DataSource = GalaxyTrack_Server.App.Configuration.SQLDataSource
            connectionStringBuilder.InitialCatalog = GalaxyTrack_Server.App.Configuration.SQLInitialCatalog
            ' With integrated security the process's Windows identity is used and no user or
            ' password is set. Otherwise both come from configuration.
            If GalaxyTrack_Server.App.Configuration.SQLIntegratedSecurity Then
                connectionStringBuilder.IntegratedSecurity = True
            Else
                connectionStringBuilder.IntegratedSecurity = False
                connectionStringBuilder.UserID = GalaxyTrack_Server.App.Configuration.SQLUser
                connectionStringBuilder.Password = GalaxyTrack_Server.App.Configuration.SQLPassword
            End If
            Return connectionStringBuilder.ConnectionString
        End Function

        ''' <summary>
        ''' Built the same way as GetConnectionString, except that every setting comes from the
        ''' SQLIxreLia configuration values. Nothing in this module decides when it is used.
        ''' </summary>
        Friend Function GetFallbackConnectionString() As String
            Dim connectionStringBuilder As New SqlConnectionStringBuilder()
            connectionStringBuilder.ApplicationName = My.Application.Info.ProductName
            connectionStringBuilder.ConnectTimeout = 30
            connectionStringBuilder.DataSource = GalaxyTrack_Server.App.Configuration.SQLIxreLiaDataSource
            connectionStringBuilder.InitialCatalog = GalaxyTrack_Server.App.Configuration.SQLIxreLiaInitialCatalog
            If GalaxyTrack_Server.App.Configuration.SQLIxreLiaIntegratedSecurity Then
                connectionStringBuilder.IntegratedSecurity = True
            Else
                connectionStringBuilder.IntegratedSecurity = False
                connectionStringBuilder.UserID = GalaxyTrack_Server.App.Configuration.SQLIxreLiaUser
                connectionStringBuilder.Password = GalaxyTrack_Server.App.Configuration.SQLIxreLiaPassword
            End If
            Return connectionStringBuilder.ConnectionString
        End Function

    End Module
End Namespace
