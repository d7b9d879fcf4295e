' A stand-in for Microsoft SQL Server (see README.md): the part of TDS 7.4 that System.Data.SqlClient
' uses, without encryption, served from SqlEngine.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Namespace SqlServerStandIn

    ''' <summary>
    ''' Accepts clients on 127.0.0.1, each served on a thread of its own.
    ''' </summary>
    Public Class TdsServer
        Private ReadOnly Engine As SqlEngine
        Private ReadOnly Listener As TcpListener

        Public Sub New(Engine As SqlEngine, Port As Integer)
            Me.Engine = Engine
            ' Only loopback clients can connect, unlike SQL Server, which can also listen on other
            ' addresses when configured to.
            Listener = New TcpListener(IPAddress.Loopback, Port)
        End Sub

        Public ReadOnly Property Port As Integer
            Get
                Return CType(Listener.LocalEndpoint, IPEndPoint).Port
            End Get
        End Property

        Public Sub Start()
            Listener.Start()
            Dim Acceptor As New Thread(AddressOf AcceptClients) With {.IsBackground = True}
            Acceptor.Start()
        End Sub

        Public Sub [Stop]()
            Listener.Stop()
        End Sub

        Private Sub AcceptClients()
            Try
                Do
                    Dim Client As TcpClient = Listener.AcceptTcpClient()
                    Dim Worker As New Thread(Sub() Serve(Client)) With {.IsBackground = True}
                    Worker.Start()
                Loop
            Catch ex As SocketException
                ' The listener was stopped.
            Catch ex As ObjectDisposedException
            End Try
        End Sub

        Private Sub Serve(Client As TcpClient)
            Try
                Using Client
                    Call New TdsConnection(Engine, Client.GetStream()).Run()
                End Using
            Catch ex As Exception
                ' The client went away, or sent what the stand-in does not take.
                Console.Error.WriteLine("Connection closed: {0}", ex.Message)
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' The kinds of value that go to the client, each with its TDS type.
    ''' </summary>
    Friend Enum ValueKind
        Int1
        Int2
        Int4
        Int8
        Bit
        DateTime
        NVarChar
        VarBinary
    End Enum

    ''' <summary>
    ''' One client connection: pre-login, login, then SQL batches, RPC and transaction requests.
    ''' </summary>
    Friend Class TdsConnection
        Private Const PacketSize As Integer = 4096
        Private Const DONE As Byte = &HFD, DONEPROC As Byte = &HFE, DONEINPROC As Byte = &HFF
        Private Const DONE_MORE As UShort = &H1, DONE_ERROR As UShort = &H2, DONE_COUNT As UShort = &H10, DONE_ATTN As UShort = &H20
        Private Const CMD_SELECT As UShort = &HC1
        Private Const SP_EXECUTESQL As Integer = 10

        Private ReadOnly Engine As SqlEngine
        Private ReadOnly Stream As Stream
        Private Session As SqlSession
        Private TransactionId As Long

        Public Sub New(Engine As SqlEngine, Stream As Stream)
            Me.Engine = Engine
            Me.Stream = Stream
        End Sub

        Public Sub Run()
            Try
                Do
                    Dim Type As Byte
                    Dim Payload As Byte() = ReadMessage(Type)
                    If Payload Is Nothing Then Exit Do
                    Dim Reply As New TdsWriter
                    Dim KeepOpen As Boolean = True
                    Select Case Type
                        Case &H12 : PreLogin(Reply)
                        Case &H10 : KeepOpen = Login(Payload, Reply)
                        Case &H1, &H3, &HE : Request(Type, New TdsReader(Payload), Reply)
                        ' Each request runs to completion before the next message is read, so an
                        ' attention cancels nothing here; it only gets the DONE with the attention
                        ' bit that SQL Server sends after cancelling.
                        Case &H6 : Reply.Done(DONE, DONE_ATTN, 0, 0)
                        ' Any other message type, such as bulk load or SSPI, closes the connection
                        ' without a reply.
                        Case Else : Exit Do
                    End Select
                    Send(Reply.ToArray())
                    If Not KeepOpen Then Exit Do
                Loop
            Finally
                If Session IsNot Nothing Then Session.Dispose()
            End Try
        End Sub

        ''' <summary>
        ''' Reads the packets of one message; Nothing when the client has closed.
        ''' </summary>
        Private Function ReadMessage(ByRef Type As Byte) As Byte()
            Dim Message As New MemoryStream
            Do
                Dim Header As Byte() = ReadExactly(8)
                If Header Is Nothing Then Return Nothing
                Type = Header(0)
                Message.Write(ReadExactly(Header(2) * 256 + Header(3) - 8), 0, Header(2) * 256 + Header(3) - 8)
                If (Header(1) And 1) = 1 Then Return Message.ToArray()
            Loop
        End Function

        Private Function ReadExactly(Count As Integer) As Byte()
            Dim Buffer(Count - 1) As Byte
            Dim Done As Integer = 0
            While Done < Count
                Dim Read As Integer = Stream.Read(Buffer, Done, Count - Done)
                If Read = 0 Then Return Nothing
                Done += Read
            End While
            Return Buffer
        End Function

        ''' <summary>
        ''' Sends a reply as tabular-result packets of at most PacketSize bytes.
        ''' </summary>
        Private Sub Send(Data As Byte())
            Dim Offset As Integer = 0
            Dim PacketId As Byte = 1
            Do
                Dim Length As Integer = Math.Min(PacketSize - 8, Data.Length - Offset)
                Dim IsLast As Boolean = Offset + Length = Data.Length
                Dim Header As Byte() = {4, CByte(If(IsLast, 1, 0)), CByte((Length + 8) >> 8), CByte((Length + 8) And &HFF), 0, 51, PacketId, 0}
                Stream.Write(Header, 0, 8)
                Stream.Write(Data, Offset, Length)
                Offset += Length
                PacketId = CByte((PacketId + 1) And &HFF)
                If IsLast Then Exit Do
            Loop
        End Sub

        ''' <summary>
        ''' Version 11.0, no encryption, no MARS.
        ''' </summary>
        Private Sub PreLogin(Reply As TdsWriter)
            Dim Options As Byte()() = {New Byte() {11, 0, 0, 0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0}}
            Dim Tokens As Byte() = {0, 1, 2, 4}
            Dim Offset As Integer = Options.Length * 5 + 1
            For i As Integer = 0 To Options.Length - 1
                Reply.Bytes(Tokens(i), CByte(Offset >> 8), CByte(Offset And &HFF), 0, CByte(Options(i).Length))
                Offset += Options(i).Length
            Next
            Reply.Bytes(&HFF)
            For Each OptionData As Byte() In Options
                Reply.Bytes(OptionData)
            Next
        End Sub

        ''' <summary>
        ''' Checks the SQL login and opens its database; False closes the connection.
        ''' </summary>
        Private Function Login(Payload As Byte(), Reply As TdsWriter) As Boolean
            Dim Field As Func(Of Integer, Byte()) = Function(At) Payload.Skip(BitConverter.ToUInt16(Payload, At)).Take(BitConverter.ToUInt16(Payload, At + 2) * 2).ToArray()
            Dim User As String = Encoding.Unicode.GetString(Field(40))
            ' The password's bytes have their halves swapped and are XORed with A5.
            Dim Password As String = Encoding.Unicode.GetString(Field(44).Select(Function(B) CByte((((B Xor &HA5) And &HF) << 4) Or ((B Xor &HA5) >> 4))).ToArray())
            Dim Database As String = Encoding.Unicode.GetString(Field(68))
            ' An empty database name opens master here, not the login's default database as SQL
            ' Server does.
            If Database = "" Then Database = "master"
            If User <> Engine.UserName OrElse Password <> Engine.Password Then
                Reply.ErrorToken(18456, 14, String.Format("Login failed for user '{0}'.", User))
                Reply.Done(DONE, DONE_ERROR, 0, 0)
                Return False
            End If
            Try
                Session = New SqlSession(Engine, Database)
            Catch ex As SqlServerError
                Reply.ErrorToken(4060, 11, String.Format("Cannot open database ""{0}"" requested by the login. The login failed.", Database))
                Reply.Done(DONE, DONE_ERROR, 0, 0)
                Return False
            End Try
            Reply.EnvChange(1, TdsWriter.BVarChar(Database), TdsWriter.BVarChar("master"))
            Reply.EnvChange(7, New Byte() {5, 9, 4, &HD0, 0, &H34}, New Byte() {0})
            ' The packet size the client asks for at login is never read; this always reports and
            ' uses 4096.
            Reply.EnvChange(4, TdsWriter.BVarChar(PacketSize.ToString()), TdsWriter.BVarChar(PacketSize.ToString()))
            Dim Name As Byte() = TdsWriter.BVarChar("SQL Server stand-in")
            Reply.Bytes(&HAD)
            Reply.UInt16(CUShort(10 + Name.Length))
            Reply.Bytes(1, &H74, 0, 0, 4)
            Reply.Bytes(Name)
            Reply.Bytes(11, 0, 0, 0)
            Reply.Done(DONE, 0, 0, 0)
            Return True
        End Function

        ''' <summary>
        ''' A SQL batch, an RPC request or a transaction manager request; an error ends it.
        ''' </summary>
        Private Sub Request(Type As Byte, Reader As TdsReader, Reply As TdsWriter)
            Reader.Skip(CInt(Reader.UInt32()) - 4)  ' ALL_HEADERS
            Dim FinalToken As Byte = If(Type = &H3, DONEPROC, DONE)
            Try
                Select Case Type
                    Case &H1
                        Session.ExecuteBatch(Reader.Chars(Reader.Remaining \ 2), New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase), Sub(Result) WriteResult(Reply, Result, DONE))
                    Case &H3
                        Rpc(Reader, Reply)
                    Case &HE
                        TransactionRequest(Reader.UInt16(), Reply)
                End Select
                Reply.Done(FinalToken, 0, 0, 0)
            Catch ex As SqlServerError
                Reply.ErrorToken(ex.Number, ex.Severity, ex.Message)
                Reply.Done(FinalToken, DONE_ERROR, 0, 0)
            End Try
        End Sub

        Private Sub TransactionRequest(RequestType As UShort, Reply As TdsWriter)
            Dim Descriptor As Byte() = New Byte() {8}.Concat(BitConverter.GetBytes(TransactionId)).ToArray()
            Select Case RequestType
                Case 5  ' begin
                    Session.BeginTransaction()
                    TransactionId += 1
                    Reply.EnvChange(8, New Byte() {8}.Concat(BitConverter.GetBytes(TransactionId)).ToArray(), New Byte() {0})
                Case 7, 8  ' commit, rollback
                    Session.EndTransaction(RequestType = 7)
                    Reply.EnvChange(CByte(If(RequestType = 7, 9, 10)), New Byte() {0}, Descriptor)
                Case Else
                    ' Save, promote and distributed-transaction requests, which SQL Server serves,
                    ' end here with error 50000.
                    Throw New SqlServerError(50000, "The stand-in takes no transaction request of type " & RequestType)
            End Select
        End Sub

        ''' <summary>
        ''' sp_executesql, or a stored procedure by name; output parameters come back as return values.
        ''' </summary>
        Private Sub Rpc(Reader As TdsReader, Reply As TdsWriter)
            Dim NameLength As UShort = Reader.UInt16()
            Dim ProcedureId As Integer = 0
            Dim ProcedureName As String = Nothing
            If NameLength = &HFFFF Then ProcedureId = Reader.UInt16() Else ProcedureName = Reader.Chars(NameLength)
            Reader.UInt16()  ' option flags
            Dim Parameters As New List(Of RpcParameter)
            While Reader.Remaining > 0
                Parameters.Add(RpcParameter.Read(Reader))
            End While

            Dim Sink As Action(Of StatementResult) = Sub(Result) WriteResult(Reply, Result, DONEINPROC)
            Dim Variables As Dictionary(Of String, Object)
            If ProcedureId = SP_EXECUTESQL Then
                Variables = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                ' The second parameter, the declared parameter list, is skipped, so declared types
                ' are never checked against the values sent.
                For Each Parameter As RpcParameter In Parameters.Skip(2)
                    Variables(Parameter.Name) = Parameter.Value
                Next
                Session.ExecuteBatch(CStr(Parameters(0).Value), Variables, Sink)
            ElseIf ProcedureName IsNot Nothing Then
                Dim Arguments = Parameters.Where(Function(P) Not P.IsDefault).Select(Function(P) New KeyValuePair(Of String, Object)(P.Name, P.Value)).ToList()
                ' Database and schema parts of the name are dropped, and the procedure is looked
                ' up in the session's current catalog only.
                Variables = Session.ExecuteProcedure(ProcedureName.Split("."c).Last().Trim("["c, "]"c), Arguments, Sink)
            Else
                Throw New SqlServerError(50000, "The stand-in takes no RPC with procedure id " & ProcedureId)
            End If

            Reply.Bytes(&H79)  ' RETURNSTATUS
            ' The status is always 0, because a RETURN statement in a procedure body is not
            ' handled, unlike SQL Server, which sends the procedure's return value.
            Reply.Int32(0)
            For i As Integer = 0 To Parameters.Count - 1
                If Not Parameters(i).IsOutput Then Continue For
                Reply.Bytes(&HAC)  ' RETURNVALUE
                Reply.UInt16(CUShort(i))
                Reply.Bytes(TdsWriter.BVarChar(Parameters(i).Name))
                Reply.Bytes(1, 0, 0, 0, 0, 1, 0)  ' status output, user type, flags nullable
                Reply.TypeInfo(Parameters(i).Kind)
                Reply.Value(Parameters(i).Kind, Variables(Parameters(i).Name))
            Next
        End Sub

        ''' <summary>
        ''' A statement's rows, if any, and its DONE token.
        ''' </summary>
        Private Shared Sub WriteResult(Reply As TdsWriter, Result As StatementResult, DoneToken As Byte)
            If Result.IsQuery Then
                Dim Kinds(Result.Columns.Length - 1) As ValueKind
                Reply.Bytes(&H81)  ' COLMETADATA
                Reply.UInt16(CUShort(Kinds.Length))
                For i As Integer = 0 To Kinds.Length - 1
                    Dim Column As Integer = i
                    Kinds(i) = KindOf(Result.DeclaredTypes(i), Result.Rows.Select(Function(Row) Row(Column)).FirstOrDefault(Function(V) Not IsDBNull(V)))
                    Reply.Bytes(0, 0, 0, 0, 1, 0)  ' user type, flags nullable
                    Reply.TypeInfo(Kinds(i))
                    Reply.Bytes(TdsWriter.BVarChar(Result.Columns(i)))
                Next
                For Each Row As Object() In Result.Rows
                    Reply.Bytes(&HD1)  ' ROW
                    For i As Integer = 0 To Kinds.Length - 1
                        Reply.Value(Kinds(i), Row(i))
                    Next
                Next
            End If
            Reply.Done(DoneToken, DONE_MORE Or If(Result.HasCount, DONE_COUNT, 0US), If(Result.IsQuery, CMD_SELECT, 0US), Result.Count)
        End Sub

        ''' <summary>
        ''' A column's kind from its declared type or, for an expression, from its first value.
        ''' </summary>
        Private Shared Function KindOf(DeclaredType As String, Sample As Object) As ValueKind
            Dim T As String = If(DeclaredType, "").ToUpperInvariant()
            If T = "" AndAlso Sample IsNot Nothing Then
                ' An integer expression such as COUNT(*) always goes out as bigint here, where SQL
                ' Server types COUNT(*) as int, so a client reading it with GetInt32 gets a cast
                ' error.
                If TypeOf Sample Is Long OrElse TypeOf Sample Is Integer Then Return ValueKind.Int8
                If TypeOf Sample Is Byte() Then Return ValueKind.VarBinary
            End If
            Select Case True
                Case T.Contains("BIGINT"), T = "INTEGER" : Return ValueKind.Int8
                Case T.Contains("SMALLINT") : Return ValueKind.Int2
                Case T.Contains("TINYINT") : Return ValueKind.Int1
                Case T.Contains("INT") : Return ValueKind.Int4
                Case T.Contains("BIT") : Return ValueKind.Bit
                ' DATE, DATETIME2, SMALLDATETIME and similar columns all go out as datetime, with
                ' its 1/300-second steps.
                Case T.Contains("DATE") : Return ValueKind.DateTime
                Case T.Contains("BINARY") : Return ValueKind.VarBinary
                ' Every other declared type, including FLOAT, REAL and DECIMAL, is sent as
                ' nvarchar text rather than as a number.
                Case Else : Return ValueKind.NVarChar
            End Select
        End Function
    End Class

    ''' <summary>
    ''' A parameter of an RPC request, with its value decoded.
    ''' </summary>
    Friend Class RpcParameter
        Public Name As String
        Public IsOutput As Boolean
        ''' <summary>
        ''' Sent without a value (a parameter whose value is Nothing): the procedure's default.
        ''' </summary>
        Public IsDefault As Boolean
        Public Kind As ValueKind
        Public Value As Object

        Public Shared Function Read(Reader As TdsReader) As RpcParameter
            Dim P As New RpcParameter With {.Name = Reader.Chars(Reader.Byte())}
            Dim Status As Byte = Reader.Byte()
            P.IsOutput = (Status And 1) = 1
            P.IsDefault = (Status And 2) = 2
            Dim Type As Byte = Reader.Byte()
            Select Case Type
                Case &H26, &H68, &H6F  ' INTN, BITN, DATETIMN
                    Dim Size As Byte = Reader.Byte()
                    P.Kind = If(Type = &H68, ValueKind.Bit, If(Type = &H6F, ValueKind.DateTime, CType(Array.IndexOf(New Byte() {1, 2, 4, 8}, Size), ValueKind)))
                    Dim Data As Byte() = Reader.Bytes(Reader.Byte())
                    P.Value = If(Data.Length = 0, DBNull.Value, DecodeFixed(Type, Data))
                ' Float, decimal, money, uniqueidentifier and any other parameter type not listed
                ' here end the request with error 50000, where SQL Server accepts them.
                Case &HA7, &HAF, &HE7, &HEF, &HA5, &HAD  ' (N)VARCHAR, (N)CHAR, VARBINARY, BINARY
                    Dim MaxLength As UShort = Reader.UInt16()
                    Dim IsText As Boolean = Type <> &HA5 AndAlso Type <> &HAD
                    If IsText Then Reader.Skip(5)  ' collation
                    P.Kind = If(IsText, ValueKind.NVarChar, ValueKind.VarBinary)
                    Dim Data As Byte() = If(MaxLength = &HFFFF, Reader.Plp(), Reader.UShortBytes())
                    If Data Is Nothing Then
                        P.Value = DBNull.Value
                    ElseIf Not IsText Then
                        P.Value = Data
                    Else
                        P.Value = If(Type = &HE7 OrElse Type = &HEF, Encoding.Unicode, Encoding.GetEncoding(1252)).GetString(Data)
                    End If
                Case Else
                    Throw New SqlServerError(50000, String.Format("The stand-in takes no parameter of TDS type 0x{0:X2} ({1}).", Type, P.Name))
            End Select
            Return P
        End Function

        Private Shared Function DecodeFixed(Type As Byte, Data As Byte()) As Object
            Select Case Type
                Case &H68 : Return Data(0) <> 0
                Case &H6F
                    Return New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(Data, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(Data, 4) * 10 / 3.0))
                Case Else
                    Select Case Data.Length
                        Case 1 : Return CLng(Data(0))
                        Case 2 : Return CLng(BitConverter.ToInt16(Data, 0))
                        Case 4 : Return CLng(BitConverter.ToInt32(Data, 0))
                        Case Else : Return BitConverter.ToInt64(Data, 0)
                    End Select
            End Select
        End Function
    End Class

    ''' <summary>
    ''' Reads the little-endian values of a client message.
    ''' </summary>
    Friend Class TdsReader
        Private ReadOnly Data As Byte()
        Private Position As Integer

        Public Sub New(Data As Byte())
            Me.Data = Data
        End Sub

        Public ReadOnly Property Remaining As Integer
            Get
                Return Data.Length - Position
            End Get
        End Property

        Public Sub Skip(Count As Integer)
            Position += Count
        End Sub

        Public Function Bytes(Count As Integer) As Byte()
            Dim Result As Byte() = Data.Skip(Position).Take(Count).ToArray()
            Position += Count
            Return Result
        End Function

        Public Function [Byte]() As Byte
            Position += 1
            Return Data(Position - 1)
        End Function

        Public Function UInt16() As UShort
            Position += 2
            Return BitConverter.ToUInt16(Data, Position - 2)
        End Function

        Public Function UInt32() As UInteger
            Position += 4
            Return BitConverter.ToUInt32(Data, Position - 4)
        End Function

        ''' <summary>
        ''' Count UTF-16 characters.
        ''' </summary>
        Public Function Chars(Count As Integer) As String
            Return Encoding.Unicode.GetString(Bytes(Count * 2))
        End Function

        ''' <summary>
        ''' Bytes after a 16-bit length; Nothing for NULL.
        ''' </summary>
        Public Function UShortBytes() As Byte()
            Dim Length As UShort = UInt16()
            Return If(Length = &HFFFF, Nothing, Bytes(Length))
        End Function

        ''' <summary>
        ''' A partially length-prefixed value: a total length, then chunks up to a zero one.
        ''' </summary>
        Public Function Plp() As Byte()
            If BitConverter.ToUInt64(Bytes(8), 0) = ULong.MaxValue Then Return Nothing
            Dim Value As New MemoryStream
            Do
                Dim Chunk As Integer = CInt(UInt32())
                If Chunk = 0 Then Return Value.ToArray()
                Value.Write(Bytes(Chunk), 0, Chunk)
            Loop
        End Function
    End Class

    ''' <summary>
    ''' Builds the token stream of a reply.
    ''' </summary>
    Friend Class TdsWriter
        Private ReadOnly Data As New MemoryStream
        Private Shared ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}

        Public Function ToArray() As Byte()
            Return Data.ToArray()
        End Function

        Public Sub Bytes(ParamArray Values As Byte())
            Data.Write(Values, 0, Values.Length)
        End Sub

        Public Sub UInt16(Value As UShort)
            Bytes(BitConverter.GetBytes(Value))
        End Sub

        Public Sub Int32(Value As Integer)
            Bytes(BitConverter.GetBytes(Value))
        End Sub

        ''' <summary>
        ''' A text after its length in characters, in one byte.
        ''' </summary>
        Public Shared Function BVarChar(Text As String) As Byte()
            Return {CByte(Text.Length)}.Concat(Encoding.Unicode.GetBytes(Text)).ToArray()
        End Function

        Public Sub Done(Token As Byte, Status As UShort, Command As UShort, Count As Long)
            Bytes(Token)
            UInt16(Status)
            UInt16(Command)
            Bytes(BitConverter.GetBytes(Count))
        End Sub

        Public Sub EnvChange(Type As Byte, NewValue As Byte(), OldValue As Byte())
            Bytes(&HE3)
            UInt16(CUShort(1 + NewValue.Length + OldValue.Length))
            Bytes(Type)
            Bytes(NewValue)
            Bytes(OldValue)
        End Sub

        Public Sub ErrorToken(Number As Integer, Severity As Byte, Message As String)
            Dim Text As Byte() = Encoding.Unicode.GetBytes(Message)
            Dim Server As Byte() = BVarChar("127.0.0.1")
            Bytes(&HAA)
            UInt16(CUShort(4 + 1 + 1 + 2 + Text.Length + Server.Length + 1 + 4))
            Int32(Number)
            Bytes(1, Severity)
            UInt16(CUShort(Message.Length))
            Bytes(Text)
            Bytes(Server)
            Bytes(0)  ' procedure name
            Int32(1)  ' line number
        End Sub

        Public Sub TypeInfo(Kind As ValueKind)
            Select Case Kind
                Case ValueKind.Int1 : Bytes(&H26, 1)
                Case ValueKind.Int2 : Bytes(&H26, 2)
                Case ValueKind.Int4 : Bytes(&H26, 4)
                Case ValueKind.Int8 : Bytes(&H26, 8)
                Case ValueKind.Bit : Bytes(&H68, 1)
                Case ValueKind.DateTime : Bytes(&H6F, 8)
                Case ValueKind.NVarChar
                    Bytes(&HE7)
                    UInt16(8000)
                    Bytes(Collation)
                Case ValueKind.VarBinary
                    Bytes(&HA5)
                    UInt16(8000)
            End Select
        End Sub

        Public Sub Value(Kind As ValueKind, Item As Object)
            If Item Is Nothing OrElse IsDBNull(Item) Then
                If Kind = ValueKind.NVarChar OrElse Kind = ValueKind.VarBinary Then UInt16(&HFFFF) Else Bytes(0)
                Return
            End If
            Dim Encoded As Byte()
            Select Case Kind
                Case ValueKind.Int1 : Encoded = {Convert.ToByte(Item)}
                Case ValueKind.Int2 : Encoded = BitConverter.GetBytes(Convert.ToInt16(Item))
                Case ValueKind.Int4 : Encoded = BitConverter.GetBytes(Convert.ToInt32(Item))
                Case ValueKind.Int8 : Encoded = BitConverter.GetBytes(Convert.ToInt64(Item))
                Case ValueKind.Bit : Encoded = {CByte(If(Convert.ToBoolean(Item), 1, 0))}
                Case ValueKind.DateTime
                    ' Days since 1900-01-01, then the time of day in 1/300 seconds.
                    Dim Moment As Date = Convert.ToDateTime(Item, CultureInfo.InvariantCulture)
                    Encoded = BitConverter.GetBytes(CInt((Moment.Date - New Date(1900, 1, 1)).TotalDays)).Concat(BitConverter.GetBytes(CUInt(Math.Round(Moment.TimeOfDay.TotalMilliseconds * 0.3)))).ToArray()
                Case ValueKind.NVarChar
                    Encoded = Encoding.Unicode.GetBytes(Convert.ToString(Item, CultureInfo.InvariantCulture))
                    UInt16(CUShort(Encoded.Length))
                    Bytes(Encoded)
                    Return
                Case Else
                    Encoded = CType(Item, Byte())
                    UInt16(CUShort(Encoded.Length))
                    Bytes(Encoded)
                    Return
            End Select
            Bytes(CByte(Encoded.Length))
            Bytes(Encoded)
        End Sub
    End Class
End Namespace
