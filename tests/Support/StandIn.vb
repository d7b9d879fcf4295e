Imports System.Data.SqlClient
Imports System.IO
Imports System.Reflection
Imports GalaxyTrack_Server
Imports SqlServerStandIn
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The SQL Server stand-in, started once in the test process on a free port with a new data folder
''' and the schema scripts, and the service's settings pointed at it.
''' </summary>
Public NotInheritable Class StandIn
    Public Const User As String = "GalaxyTrack"
    Public Const Password As String = "GalaxyTrack"
    Public Shared ReadOnly Server As TdsServer

    Shared Sub New()
        Dim Engine As New SqlEngine(Path.Combine(Path.GetTempPath(), "galaxytrack-tests-" & Guid.NewGuid().ToString("N")), User, Password)
        For Each Script As String In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Database"), "*.sql")
            Engine.RunScript(Script)
        Next
        Server = New TdsServer(Engine, 0)
        Server.Start()
        ' The service reads a settings file that must hold every setting before it starts; the
        ' shipped one goes where the service looks, unless a file is there already.
        Dim DataDirectory As String = CStr(GetType(App).Assembly.GetType("App2.ConnectionStrings").GetMethod("GetDataDirectory", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Nothing))
        If Not File.Exists(Path.Combine(DataDirectory, "CONFIGURATION_FILE")) Then
            Directory.CreateDirectory(DataDirectory)
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CONFIGURATION_FILE"), Path.Combine(DataDirectory, "CONFIGURATION_FILE"))
        End If
        PointAt(Server.Port)
    End Sub

    ''' <summary>
    ''' Points both of the service's databases at a port of this machine.
    ''' </summary>
    Public Shared Sub PointAt(Port As Integer)
        With App.Configuration
            .SQLDataSource = "127.0.0.1," & Port
            .SQLInitialCatalog = "GalaxyTrack"
            .SQLIntegratedSecurity = False
            .SQLUser = User
            .SQLPassword = Password
            .SQLIxreLiaDataSource = "127.0.0.1," & Port
            .SQLIxreLiaInitialCatalog = "Sage100DataWarehouse"
            .SQLIxreLiaIntegratedSecurity = False
            .SQLIxreLiaUser = User
            .SQLIxreLiaPassword = Password
        End With
    End Sub

    ''' <summary>
    ''' Points the primary or the fallback database, until disposed, at a port that drops each
    ''' connection: a server that is down, which SqlClient finds at once (a closed port costs it
    ''' the whole connect timeout).
    ''' </summary>
    Public Shared Function Down(Primary As Boolean) As IDisposable
        Dim Dropping As New DroppingPort()
        If Primary Then App.Configuration.SQLDataSource = "127.0.0.1," & Dropping.Port Else App.Configuration.SQLIxreLiaDataSource = "127.0.0.1," & Dropping.Port
        Return Dropping
    End Function

    Private Class DroppingPort
        Implements IDisposable
        Private ReadOnly Listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)

        Public Sub New()
            Listener.Start()
            Dim Dropper As New Threading.Thread(
                Sub()
                    Try
                        Do
                            Listener.AcceptTcpClient().Close()
                        Loop
                    Catch ex As Net.Sockets.SocketException
                    End Try
                End Sub) With {.IsBackground = True}
            Dropper.Start()
        End Sub

        Public ReadOnly Property Port As Integer
            Get
                Return CType(Listener.LocalEndpoint, Net.IPEndPoint).Port
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            Listener.Stop()
            PointAt(Server.Port)
        End Sub
    End Class

    ''' <summary>
    ''' Runs SQL with the values as @p0, @p1 ...; returns the first value of the first row.
    ''' </summary>
    Public Shared Function Scalar(Catalog As String, Sql As String, ParamArray Values() As Object) As Object
        Using Connection As New SqlConnection(New SqlConnectionStringBuilder With {
                .DataSource = "127.0.0.1," & Server.Port, .InitialCatalog = Catalog, .UserID = User, .Password = Password}.ConnectionString)
            Connection.Open()
            Using Command As New SqlCommand(Sql, Connection)
                For i As Integer = 0 To Values.Length - 1
                    Command.Parameters.AddWithValue("@p" & i, If(Values(i), DBNull.Value))
                Next
                Return Command.ExecuteScalar()
            End Using
        End Using
    End Function

    Public Shared Function Count(Catalog As String, Sql As String, ParamArray Values() As Object) As Integer
        Return CInt(Scalar(Catalog, Sql, Values))
    End Function
End Class
