' A stand-in for Microsoft SQL Server, which can't be had here (see README.md): it listens on
' 127.0.0.1 and serves the TDS requests of System.Data.SqlClient from SQLite databases.
Imports System.Threading

Namespace SqlServerStandIn
    Public Module Program
        Private Const Usage As String = "SqlServer.exe DATADIR [--port N] [--user NAME] [--password PASSWORD] [SCRIPT.sql ...]"

        ''' <summary>
        ''' Runs the scripts, then serves clients until the process is stopped.
        ''' </summary>
        Public Function Main(Args As String()) As Integer
            If Args.Length = 0 Then
                Console.Error.WriteLine(Usage)
                Return 2
            End If
            Dim Port As Integer = 1433
            Dim User As String = "GalaxyTrack"
            Dim Password As String = "GalaxyTrack"
            Dim Scripts As New List(Of String)
            Dim i As Integer = 1
            While i < Args.Length
                Select Case Args(i)
                    Case "--port" : i += 1 : Port = Integer.Parse(Args(i))
                    Case "--user" : i += 1 : User = Args(i)
                    Case "--password" : i += 1 : Password = Args(i)
                    Case Else : Scripts.Add(Args(i))
                End Select
                i += 1
            End While

            Dim Engine As New SqlEngine(Args(0), User, Password)
            For Each Script As String In Scripts
                Engine.RunScript(Script)
            Next
            Dim Server As New TdsServer(Engine, Port)
            Server.Start()
            Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:{0}", Server.Port)
            Thread.Sleep(Timeout.Infinite)
            Return 0
        End Function
    End Module
End Namespace
