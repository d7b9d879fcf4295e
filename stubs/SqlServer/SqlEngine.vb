' A stand-in for Microsoft SQL Server (see README.md): runs T-SQL on SQLite, one database file a
' catalog. It rewrites only what the project's T-SQL uses and SQLite lacks.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace SqlServerStandIn

    ''' <summary>
    ''' An error that reaches the client as a SQL Server error.
    ''' </summary>
    Public Class SqlServerError
        Inherits Exception
        Public ReadOnly Number As Integer
        Public ReadOnly Severity As Byte

        Public Sub New(Number As Integer, Message As String, Optional Severity As Byte = 16)
            MyBase.New(Message)
            Me.Number = Number
            Me.Severity = Severity
        End Sub
    End Class

    ''' <summary>
    ''' The outcome of one statement: its rows when it is a query, else the rows it changed.
    ''' </summary>
    Public Class StatementResult
        Public IsQuery As Boolean
        Public Columns As String()
        Public DeclaredTypes As String()
        Public ReadOnly Rows As New List(Of Object())
        Public Count As Long
        ''' <summary>
        ''' False for statements that report no count, and under SET NOCOUNT ON.
        ''' </summary>
        Public HasCount As Boolean
    End Class

    Public Class StoredProcedure
        Public Name As String
        Public ReadOnly Parameters As New List(Of String)
        Public Body As String
    End Class

    ''' <summary>
    ''' The server's catalogs, its login and its stored procedures.
    ''' </summary>
    Public Class SqlEngine
        Public ReadOnly DataDirectory As String
        Public ReadOnly UserName As String
        Public ReadOnly Password As String
        Private ReadOnly Procedures As New Dictionary(Of String, StoredProcedure)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(DataDirectory As String, UserName As String, Password As String)
            Me.DataDirectory = DataDirectory
            Me.UserName = UserName
            Me.Password = Password
            Directory.CreateDirectory(DataDirectory)
            If Not File.Exists(CatalogFile("master")) Then SqliteConnection.CreateFile(CatalogFile("master"))
        End Sub

        Public Function CatalogFile(Catalog As String) As String
            Return Path.Combine(DataDirectory, Catalog & ".db")
        End Function

        Public Sub CreateDatabase(Catalog As String)
            If File.Exists(CatalogFile(Catalog)) Then
                Throw New SqlServerError(1801, String.Format("Database '{0}' already exists. Choose a different database name.", Catalog))
            End If
            SqliteConnection.CreateFile(CatalogFile(Catalog))
        End Sub

        Public Sub AddProcedure(Catalog As String, Procedure As StoredProcedure)
            SyncLock Procedures
                ' A second CREATE PROCEDURE with the same name in the same catalog silently
                ' replaces the first here, where SQL Server refuses it with error 2714; ALTER
                ' PROCEDURE is not recognized at all.
                Procedures(Catalog & "." & Procedure.Name) = Procedure
            End SyncLock
        End Sub

        Public Function FindProcedure(Catalog As String, Name As String) As StoredProcedure
            Dim Procedure As StoredProcedure = Nothing
            SyncLock Procedures
                If Not Procedures.TryGetValue(Catalog & "." & Name, Procedure) Then
                    Throw New SqlServerError(2812, String.Format("Could not find stored procedure '{0}'.", Name))
                End If
            End SyncLock
            Return Procedure
        End Function

        ''' <summary>
        ''' Runs a script's batches, which GO lines divide, as sqlcmd does: an error is reported
        ''' and the next batch runs.
        ''' </summary>
        Public Sub RunScript(FileName As String)
            Using Session As New SqlSession(Me, "master")
                For Each Batch As String In Regex.Split(File.ReadAllText(FileName), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                    Try
                        Session.ExecuteBatch(Batch, New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase), Sub(Result) Return)
                    Catch ex As SqlServerError
                        Console.Error.WriteLine("{0}: Msg {1}: {2}", Path.GetFileName(FileName), ex.Number, ex.Message)
                    End Try
                Next
            End Using
        End Sub
    End Class

    ''' <summary>
    ''' One client's connection: its current catalog, transaction and settings.
    ''' </summary>
    Public Class SqlSession
        Implements IDisposable

        Private Const Options As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
        Private ReadOnly Engine As SqlEngine
        Private Connection As SqliteConnection
        Private Transaction As SqliteTransaction
        Private NoCount As Boolean
        Private LastCount As Long
        Public Property Catalog As String

        Public Sub New(Engine As SqlEngine, Catalog As String)
            Me.Engine = Engine
            Use(Catalog)
        End Sub

        Public Sub Use(NewCatalog As String)
            If Not File.Exists(Engine.CatalogFile(NewCatalog)) Then
                Throw New SqlServerError(911, String.Format("Database '{0}' does not exist. Make sure that the name is entered correctly.", NewCatalog))
            End If
            If Connection IsNot Nothing Then Connection.Dispose()
            Connection = New SqliteConnection("Data Source=" & Engine.CatalogFile(NewCatalog))
            Connection.Open()
            Using Pragmas As New SqliteCommand("PRAGMA busy_timeout=30000", Connection)
                Pragmas.ExecuteNonQuery()
            End Using
            Catalog = NewCatalog
        End Sub

        Public Sub BeginTransaction()
            Transaction = Connection.BeginTransaction()
        End Sub

        Public Sub EndTransaction(Commit As Boolean)
            If Transaction Is Nothing Then
                ' A ROLLBACK with no open transaction also gets this number 3902 and its COMMIT
                ' wording, where SQL Server answers 3903 with a ROLLBACK message; no nesting count
                ' like @@TRANCOUNT is kept either.
                Throw New SqlServerError(3902, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.")
            End If
            If Commit Then Transaction.Commit() Else Transaction.Rollback()
            Transaction = Nothing
        End Sub

        ''' <summary>
        ''' Runs a batch: a CREATE PROCEDURE, or statements whose results go to Sink.
        ''' </summary>
        Public Sub ExecuteBatch(Text As String, Variables As Dictionary(Of String, Object), Sink As Action(Of StatementResult))
            ' Comments are cut even inside string literals, unlike SQL Server, so a literal
            ' holding -- loses the rest of its line; block comments are left in place.
            Text = Regex.Replace(Text, "--[^\r\n]*", "")
            Dim M As Match = Regex.Match(Text, "^\s*CREATE\s+PROC(?:EDURE)?\s+(?:\[?dbo\]?\.)?\[?(\w+)\]?(.*?)\bAS\b(.*)$", Options)
            If M.Success Then
                Engine.AddProcedure(Catalog, ParseProcedure(M.Groups(1).Value, M.Groups(2).Value, M.Groups(3).Value))
                Return
            End If
            ' T-SQL lets statements follow each other without a semicolon; the project's does so
            ' before SELECT @x = ...
            Text = Regex.Replace(Text, "\s(?=SELECT\s+@\w+\s*=)", ";", RegexOptions.IgnoreCase)
            For Each Statement As String In SplitStatements(Text)
                Execute(Statement, Variables, Sink)
            Next
        End Sub

        ''' <summary>
        ''' Runs a stored procedure with arguments given by name and returns its variables as they end.
        ''' </summary>
        Public Function ExecuteProcedure(Name As String, Arguments As List(Of KeyValuePair(Of String, Object)), Sink As Action(Of StatementResult)) As Dictionary(Of String, Object)
            Dim Procedure As StoredProcedure = Engine.FindProcedure(Catalog, Name)
            Dim Variables As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For Each Argument In Arguments
                If Not Procedure.Parameters.Contains(Argument.Key, StringComparer.OrdinalIgnoreCase) Then
                    Throw New SqlServerError(8145, String.Format("{0} is not a parameter for procedure {1}.", Argument.Key, Procedure.Name))
                End If
                Variables(Argument.Key) = Argument.Value
            Next
            ' A parameter declared with a default must still be supplied here, because
            ' ParseProcedure keeps only the names, unlike SQL Server, which then uses the default.
            For Each Parameter As String In Procedure.Parameters
                If Not Variables.ContainsKey(Parameter) Then
                    Throw New SqlServerError(201, String.Format("Procedure or function '{0}' expects parameter '{1}', which was not supplied.", Procedure.Name, Parameter))
                End If
            Next
            ' A SET in a procedure lasts until the procedure returns.
            Dim CallerNoCount As Boolean = NoCount
            Try
                For Each Statement As String In SplitStatements(Procedure.Body)
                    Execute(Statement, Variables, Sink)
                Next
            Finally
                NoCount = CallerNoCount
            End Try
            Return Variables
        End Function

        Private Shared Function ParseProcedure(Name As String, ParameterText As String, Body As String) As StoredProcedure
            Dim Procedure As New StoredProcedure With {.Name = Name}
            For Each Parameter As Match In Regex.Matches(ParameterText, "@\w+")
                Procedure.Parameters.Add(Parameter.Value)
            Next
            Dim Block As Match = Regex.Match(Body.Trim(), "^BEGIN\b(.*)\bEND$", Options)
            Procedure.Body = If(Block.Success, Block.Groups(1).Value, Body)
            Return Procedure
        End Function


        ''' <summary>
        ''' Divides a batch at the semicolons outside quotes.
        ''' </summary>
        Private Shared Function SplitStatements(Text As String) As List(Of String)
            Dim Statements As New List(Of String)
            Dim Current As New StringBuilder
            Dim InQuote As Boolean = False
            For Each C As Char In Text & ";"
                If C = "'"c Then InQuote = Not InQuote
                If C = ";"c AndAlso Not InQuote Then
                    If Current.ToString().Trim() <> "" Then Statements.Add(Current.ToString().Trim())
                    Current.Clear()
                Else
                    Current.Append(C)
                End If
            Next
            Return Statements
        End Function

        Private Sub Execute(Statement As String, Variables As Dictionary(Of String, Object), Sink As Action(Of StatementResult))
            Dim M As Match = Regex.Match(Statement, "^SET\s+NOCOUNT\s+(ON|OFF)$", Options)
            If M.Success Then
                NoCount = M.Groups(1).Value.Equals("ON", StringComparison.OrdinalIgnoreCase)
                Return
            End If
            M = Regex.Match(Statement, "^CREATE\s+DATABASE\s+\[?(\w+)\]?$", Options)
            If M.Success Then
                Engine.CreateDatabase(M.Groups(1).Value)
                Return
            End If
            M = Regex.Match(Statement, "^USE\s+\[?(\w+)\]?$", Options)
            If M.Success Then
                Use(M.Groups(1).Value)
                Return
            End If

            ' SET NOCOUNT, USE and CREATE DATABASE return before this point and leave LastCount as
            ' it was, whereas SQL Server resets @@ROWCOUNT to 0 after SET and USE.
            Dim Sql As String = Regex.Replace(Statement, "@@ROWCOUNT", LastCount.ToString(CultureInfo.InvariantCulture), RegexOptions.IgnoreCase)
            ' SELECT @x = expression: the value goes into the variable, not to the client.
            Dim Target As Match = Regex.Match(Sql, "^SELECT\s+(@\w+)\s*=\s*(.*)$", Options)
            If Target.Success Then
                Sql = "SELECT " & Target.Groups(2).Value
                ' Variables come only from the batch's or procedure's parameters; a DECLARE
                ' statement is not handled and goes on to SQLite as written.
                If Not Variables.ContainsKey(Target.Groups(1).Value) Then Throw UndeclaredVariable(Target.Groups(1).Value)
            End If
            ' IDENTITY columns become SQLite's own row ids.
            Sql = Regex.Replace(Sql, "\b\w*INT\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)", "INTEGER", Options)
            ' DELETE TOP (n) deletes n of the rows that the WHERE clause selects.
            Sql = Regex.Replace(Sql, "^DELETE\s+TOP\s*\((.+?)\)\s+(?:FROM\s+)?(\[?\w+\]?)(.*)$", "DELETE FROM $2 WHERE rowid IN (SELECT rowid FROM $2$3 LIMIT $1)", Options)
            Sql = Regex.Replace(Sql, "^SELECT\s+TOP\s*\((.+?)\)\s+(.*)$", "SELECT $2 LIMIT $1", Options)

            Dim Result As StatementResult = Query(Sql, Variables)
            If Target.Success Then
                ' Each row assigns the variable in turn, so the last one stays.
                If Result.Rows.Count > 0 Then Variables(Target.Groups(1).Value) = Result.Rows(Result.Rows.Count - 1)(0)
                Result.IsQuery = False
            End If
            LastCount = Result.Count
            Result.HasCount = Not NoCount AndAlso (Result.IsQuery OrElse Target.Success OrElse Regex.IsMatch(Sql, "^(INSERT|UPDATE|DELETE)\b", Options))
            Sink(Result)
        End Sub

        Private Shared Function UndeclaredVariable(Name As String) As SqlServerError
            Return New SqlServerError(137, String.Format("Must declare the scalar variable ""{0}"".", Name), 15)
        End Function

        ''' <summary>
        ''' Runs one statement on SQLite, with the variables it names as parameters.
        ''' </summary>
        Private Function Query(Sql As String, Variables As Dictionary(Of String, Object)) As StatementResult
            Using Command As New SqliteCommand(Sql, Connection, Transaction)
                Dim Named As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                For Each Name As Match In Regex.Matches(Regex.Replace(Sql, "'[^']*'", ""), "@\w+")
                    If Not Named.Add(Name.Value) Then Continue For
                    If Not Variables.ContainsKey(Name.Value) Then Throw UndeclaredVariable(Name.Value)
                    Command.Parameters.Add(New SqliteParameter(Name.Value, ToSqlite(Variables(Name.Value))))
                Next
                Try
                    Using Reader As SqliteDataReader = Command.ExecuteReader()
                        Dim Result As New StatementResult With {.IsQuery = Reader.FieldCount > 0}
                        If Result.IsQuery Then
                            ReDim Result.Columns(Reader.FieldCount - 1), Result.DeclaredTypes(Reader.FieldCount - 1)
                            For i As Integer = 0 To Reader.FieldCount - 1
                                Result.Columns(i) = Reader.GetName(i)
                                Result.DeclaredTypes(i) = Reader.GetDataTypeName(i)
                            Next
                            While Reader.Read()
                                Dim Row(Reader.FieldCount - 1) As Object
                                Reader.GetValues(Row)
                                Result.Rows.Add(Row)
                            End While
                            Result.Count = Result.Rows.Count
                        Else
                            Result.Count = Math.Max(Reader.RecordsAffected, 0)
                        End If
                        Return Result
                    End Using
                Catch ex As SqliteException
                    Dim Missing As Match = Regex.Match(ex.Message, "no such table: (\S+)")
                    If Missing.Success Then Throw New SqlServerError(208, String.Format("Invalid object name '{0}'.", Missing.Groups(1).Value))
                    ' Any SQLite error other than a missing table reaches the client as number
                    ' 50000 with SQLite's wording, not with SQL Server's own numbers and messages.
                    Throw New SqlServerError(50000, ex.Message.Replace("SQLite error" & vbLf, ""))
                End Try
            End Using
        End Function

        ''' <summary>
        ''' Values as SQLite keeps them: dates as sortable text, bits as numbers.
        ''' </summary>
        Private Shared Function ToSqlite(Value As Object) As Object
            If TypeOf Value Is Date Then Return CDate(Value).ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
            If TypeOf Value Is Boolean Then Return If(CBool(Value), 1L, 0L)
            Return If(Value, DBNull.Value)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If Transaction IsNot Nothing Then Transaction.Dispose()
            Connection.Dispose()
        End Sub
    End Class
End Namespace
