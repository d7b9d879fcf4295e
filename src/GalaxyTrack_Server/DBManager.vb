' Reads and writes station records and RFID-style tag observations in SQL Server through the
' inherited connection manager. Each public method opens its own connection, builds a command from
' a named query, adds parameters, and executes it, catching and logging exceptions so callers get
' False or an empty result instead of an error. Tag observations are inserted, read back while
' unposted (as a batch or one at a time), then marked posted by record id. A failed insert is also
' appended to a daily CSV file in a Temp folder beside the application.
Imports System.Data.SqlClient
Imports RenleTro.GalaxyTrack.IxreLia.Core
Namespace GalaxyTrack_Server
Public Class DBManager
    Inherits RenleTro.Data.SqlConnectionManager
    Private _LogDBErrors As Boolean = False
    ''' <summary>
    ''' Resolved once per instance to an absolute path under the application directory; LogToFile
    ''' creates the folder on first use if it is missing.
    ''' </summary>
    Private ReadOnly TempDir As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(My.Application.Info.DirectoryPath, "Temp"))

    'Returns a list of all station masters
    Public Function GetStationList() As List(Of StationMaster)
        Dim StnList = New List(Of StationMaster)
        Try
            Using cnx = GetConnection()
                Dim cmd = GetCommand(qGetStationList, cnx)
                cnx.Open()
                ' One StationMaster per row. If an exception is thrown partway, the rows read so
                ' far are still returned after logging, so an empty list can mean either no
                ' stations or a failure.
                Using reader = cmd.ExecuteReader
                    While reader.Read()
                        Dim stn = New StationMaster
                        With stn
                            .Name = RenleTro.Tools.ValueTools.MakeNotNothing(reader.Item(GalaxyTrackServer.fnStationName), "", False)
                            .Description = RenleTro.Tools.ValueTools.MakeNotNothing(reader.Item(GalaxyTrackServer.fnStationDescription), "", False)
                            .MasterName = RenleTro.Tools.ValueTools.MakeNotNothing(reader.Item(GalaxyTrackServer.fnStationMaster), "", False)
                            ' Unlike the other three fields, a missing alias falls back to Nothing
                            ' rather than an empty string.
                            .StationAlias = RenleTro.Tools.ValueTools.MakeNotNothing(reader.Item(GalaxyTrackServer.fnStationAlias), Nothing, False)
                        End With
                        StnList.Add(stn)
                    End While
                End Using
            End Using
        Catch ex As Exception
            RenleTro.Logger.Log(RenleTro.Logger.LogLevel.Error, "Exception getting station list: {0}", ex)
        End Try
        Return StnList
    End Function

    Public Function LogEvent(Timestamp As Date, Level As String, Message As String) As Boolean
        Try
            Using cnx = GetConnection()
                Dim cmd = GetCommand(qLogEvent, cnx)
                cmd.Parameters.Add(CreateParameter(PrmLogTimestamp, Timestamp, True))
                cmd.Parameters.Add(CreateParameter(PrmLogLevel, Level, SqlDbType.VarChar, True))
                cmd.Parameters.Add(CreateParameter(PrmLogMessage, Message, SqlDbType.VarChar, True))
                cnx.Open()
                ' True only when the command reports the one row it writes.
                Return cmd.ExecuteNonQuery = 1
            End Using
        Catch ex As Exception
            RenleTro.Logger.Log(RenleTro.Logger.LogLevel.Error, "Exception calling LogEvent: {0}", ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' The station's name is the only value not being changed, so it goes in last as the key for
    ''' the update.
    ''' </summary>
    Public Function UpdateStation(StnInfo As StationMaster) As Boolean
        Try
            Using cnx = GetConnection()
                Dim cmd = GetCommand(qUpdateStation, cnx)
                cmd.Parameters.Add(CreateParameter(PrmStationDescription, StnInfo.Description, SqlDbType.VarChar, True))
                cmd.Parameters.Add(CreateParameter(PrmStationMaster, StnInfo.MasterName, SqlDbType.VarChar, True))
                cmd.Parameters.Add(CreateParameter(PrmStationAlias, StnInfo.StationAlias, SqlDbType.VarChar, True))
                cmd.Parameters.Add(CreateParameter(PrmStationName, StnInfo.Name, SqlDbType.VarChar, True))
                cnx.Open()
                ' True only when the station's row was changed, so an unknown name returns False
                ' without an error being logged.
                Return cmd.ExecuteNonQuery = 1
            End Using
        Catch ex As Exception
            RenleTro.Logger.Log(RenleTro.Logger.LogLevel.Error, "Exception calling UpdateStation: {0}", ex)
        End Try
        Return False
    End Function

    'Creates a new station record
    Public Function AddStation(StnInfo As StationMaster, SeqNum As Integer) As Boolean
        ' Returns exactly what CreateNewStation returns; the sequence number is not passed on.
        If CreateNewStation(StnInfo) Then
            Return True
        End If
        Return False
    End Function

    Public Function DeleteStation(Name As String) As Boolean
        Try
            Using cnx = GetConnection()
                Dim cmd = GetCommand(qDeleteStation, cnx)
                cmd.Parameters.Add(CreateParameter(PrmStationName, Name, SqlDbType.VarChar, True))
                cnx.Open()
                ' Deleting an unknown name affects zero rows and returns False without logging
                ' anything.
                Return cmd.ExecuteNonQuery = 1
            End Using
        Catch ex As Exception
            RenleTro.Logger.Log(RenleTro.Logger.LogLevel.Error, "Exception while attempting to delete the station: {0}", ex)
        End Try
        Return False
    End Function

    Public Function InsertTagObservation(TagObs As TagObservation) As Boolean
        InsertTagObservation = False
        Dim LogMsg As String = ""
        Try
            Using cnx As SqlConnection = GetConnection()
                Dim cmd As SqlCommand = GetCommand(qInsertTagOb, cnx)

                'Setup parameters
                cmd.Parameters.Add(CreateParameter(PrmLogTimestamp, TagObs.Timestamp, True))
                cmd.Parameters.Add(CreateParameter(PrmTagID, TagObs.TagID, SqlDbType.VarChar, True))
                ' When the tag could not be parsed, its four detail parameters are still added as
                ' DBNull, so the insert command always has the same parameter set.
                If TagObs.ParsedTag IsNot Nothing Then
                    ' CUShort throws OverflowException for a tag type outside 0 to 65535; the
                    ' Catch below logs it and the insert is reported as failed.
                    cmd.Parameters.Add(CreateParameter(PrmTagType, CUShort(TagObs.ParsedTag.TagType)))
                    cmd.Parameters.Add(CreateParameter(PrmTagSerialNumber, TagObs.ParsedTag.SerialNumber, True))
                    cmd.Parameters.Add(CreateParameter(PrmTagSeqNum, TagObs.ParsedTag.SequenceNumber, SqlDbType.SmallInt, True))
                    cmd.Parameters.Add(CreateParameter(PrmTagHash, TagObs.ParsedTag.Hash))
                Else
                    cmd.Parameters.AddWithValue(PrmTagType, DBNull.Value)
                    cmd.Parameters.AddWithValue(PrmTagSerialNumber, DBNull.Value)
                    cmd.Parameters.AddWithValue(PrmTagSeqNum, DBNull.Value)
                    cmd.Parameters.AddWithValue(PrmTagHash, DBNull.Value)
                End If

                cmd.Parameters.Add(CreateParameter(ObStation, TagObs.StationName, SqlDbType.VarChar, True))
                cmd.Parameters.Add(CreateParameter(PrmReaderId, TagObs.ReaderId))
                cmd.Parameters.Add(CreateParameter(PrmAntennaId, TagObs.Antenna))
                cmd.Parameters.Add(CreateParameter(PrmResult, TagObs.Result, True))
                cmd.Parameters.Add(CreateParameter(PrmErrorCode, TagObs.ErrorCode))
                cmd.Parameters.Add(CreateParameter(PrmCode1, TagObs.Code1, SqlDbType.VarChar, True))

                LogMsg = cmd.CommandText
                ' The command's properties are captured before the connection opens, so the
                ' failure file can record them even when Open or the insert throws.
                LogMsg = GetProperties(cmd)
                cnx.Open()

                ' Assigning to the function name keeps the result available to the failure check
                ' after the Using and Try blocks end.
                InsertTagObservation = cmd.ExecuteNonQuery = 1
            End Using
        Catch ex As Exception
            RenleTro.Logger.Log(RenleTro.Logger.LogLevel.Error, "Exception calling InsertTagObservation: {0}", ex)
        End Try
        ' Reached both when the insert affected no row and after an exception, so every failed
        ' insert is written to the SQL failure file.
        If Not InsertTagObservation Then
            ' LogMsg is still empty only if an exception came before the command's properties were
            ' captured; the observation's own properties are written instead.
            If String.IsNullOrEmpty(LogMsg) Then
                LogMsg = "Insert TagObs: " & GetProperties(TagObs) & "."
            End If
            LogDBFailure(LogMsg)
        End If
    End Function

    ''' <summary>
    ''' No Try block here, so a connection or query error reaches the caller rather than becoming a
    ''' zero result.
    ''' </summary>
    Public Function GetUnPostedTagObservationCount() As Integer
        GetUnPostedTagObservationCount = 0
        Using cnx As SqlConnection = GetConnection()
            Dim cmd As SqlCommand = GetCommand(qGetNumUnpostedTagObs, cnx)
            cnx.Open()
            ' The scalar result is converted by MakeInt32 with 0 as its default.
            GetUnPostedTagObservationCount = RenleTro.Tools.ValueTools.MakeInt32(cmd.ExecuteScalar, 0)
        End Using
    End Function

    Public Function GetUnpostedTagObservations(NumTransactions As Integer, ByRef UnpostedList As List(Of TagObservation)) As Boolean
        Try
            ' A new list is assigned before anything else, so the caller's reference is never left
            ' pointing at an older list.
            UnpostedList = New List(Of TagObservation)
            Using cnx As SqlConnection = GetConnection()
                Dim cmd As SqlCommand = GetCommand(qGetNUnpostedTagObs, cnx)
                cmd.Parameters.Add(CreateParameter(PrmNumTrans, NumTransactions))
                cnx.Open()
                Using reader As SqlDataReader = cmd.ExecuteReader
                    While reader.Read
                        Dim tagob As New TagObservation
                        With tagob
                            ' CLng and the CInt for Result below throw on a DBNull value; the
                            ' Catch then returns False while UnpostedList keeps the rows already
                            ' added.
                            .RecordId = CLng(reader.Item(ReqRecordId))
                            .Timestamp = RenleTro.Tools.ValueTools.MakeDate(reader.Item(LogTimestamp), Date.MinValue)
                            .TagID = RenleTro.Tools.ValueTools.MakeNotNothing(reader.Item(ObTagID), Nothing, False)
                            .StationName = RenleTro.Tools.ValueTools.MakeNotNothing(reader.Item(ObStation), Nothing, False)
                            .ReaderId = RenleTro.Tools.ValueTools.MakeInt32(reader.Item(ObReaderId), 0)
                            .Antenna = RenleTro.Tools.ValueTools.MakeInt32(reader.Item(ObAntenna), 0)
                            .Result = CInt(reader.Item(ObResult))
                            .ErrorCode = RenleTro.Tools.ValueTools.MakeInt32(reader.Item(ObErrorCode), 0)
                            .Code1 = RenleTro.Tools.ValueTools.MakeNotNothing(reader.Item(ObCode1), Nothing, False)
                        End With
                        UnpostedList.Add(tagob)
                    End While
                End Using
            End Using
            ' UnpostedList was assigned at the top, so this comes down to the count: True when at
            ' least one unposted row came back, False for none.
            GetUnpostedTagObservations = UnpostedList IsNot Nothing And UnpostedList.Count > 0
        Catch ex As Exception
            RenleTro.Logger.Log(RenleTro.Logger.LogLevel.Error, "Excption getting unposted tag observations: {0}", ex)
            GetUnpostedTagObservations = False
        End Try
    End Function

    Public Function GetNextUnpostedTagObservation(ByRef TagObs As TagObservation) As Boolean
        Try
            ' Cleared first so that a query returning no rows leaves the caller with Nothing and a
            ' False result.
            TagObs = Nothing
            Using cnx As SqlConnection = GetConnection()
                Dim cmd As SqlCommand = GetCommand(qGetNextUnpostedTagObs, cnx)
                cnx.Open()
                Using reader As SqlDataReader = cmd.ExecuteReader
                    ' Only the first row of the result is used, whatever the query returns.
                    If reader.Read Then
                        TagObs = New TagObservation
                        With TagObs
                            .RecordId = CLng(reader.Item(ReqRecordId))
                            .Timestamp = RenleTro.Tools.ValueTools.MakeDate(reader.Item(LogTimestamp), Date.MinValue)
                            .TagID = RenleTro.Tools.ValueTools.MakeNotNothing(reader.Item(ObTagID), Nothing, False)
                            ' Here a missing station name becomes an empty string, while the batch
                            ' reader above leaves it as Nothing.
                            .StationName = RenleTro.Tools.ValueTools.MakeNotNothing(reader.Item(ObStation), "", False)
                            .ReaderId = RenleTro.Tools.ValueTools.MakeInt32(reader.Item(ObReaderId), 0)
                            .Antenna = RenleTro.Tools.ValueTools.MakeInt32(reader.Item(ObAntenna), 0)
                            .Result = CInt(reader.Item(ObResult))
                            .ErrorCode = RenleTro.Tools.ValueTools.MakeInt32(reader.Item(ObErrorCode), 0)
                            .Code1 = RenleTro.Tools.ValueTools.MakeNotNothing(reader.Item(ObCode1), Nothing, False)
                        End With
                    End If
                End Using
            End Using
            ' If a conversion throws after the object was created, the Catch returns False even
            ' though TagObs is no longer Nothing.
            GetNextUnpostedTagObservation = TagObs IsNot Nothing
        Catch ex As Exception
            RenleTro.Logger.Log(RenleTro.Logger.LogLevel.Error, "Excption getting unposted tag observations: {0}", ex)
            GetNextUnpostedTagObservation = False
        End Try
    End Function

    Public Function UpdateTagObservationPostDate(RecordId As Long) As Boolean
        Try
            Using cnx = GetConnection()
                Dim cmd = GetCommand(qUpdTagObPostDate, cnx)
                ' The post date is the current UTC time, not the observation's own timestamp.
                cmd.Parameters.Add(CreateParameter(PrmPostDate, Date.UtcNow, True))
                cmd.Parameters.Add(CreateParameter(PrmRecordId, RecordId))
                cnx.Open()
                ' True only when exactly one record matched the id; an unknown id returns False
                ' without logging.
                Return cmd.ExecuteNonQuery = 1
            End Using
        Catch ex As Exception
            RenleTro.Logger.Log(RenleTro.Logger.LogLevel.Error, "Exception calling UpdateTagObservationPostDate: {0}", ex)
        End Try
        Return False
    End Function

    'Creates a new station record in the database.
    Private Function CreateNewStation(StnInfo As StationMaster) As Boolean
        Try
            Using cnx = GetConnection()
                Dim cmd = GetCommand(qCreateNewStation, cnx)
                cmd.Parameters.Add(CreateParameter(PrmStationName, StnInfo.Name, SqlDbType.VarChar, True))
                cmd.Parameters.Add(CreateParameter(PrmStationDescription, StnInfo.Description, SqlDbType.VarChar, True))
                cmd.Parameters.Add(CreateParameter(PrmStationMaster, StnInfo.MasterName, SqlDbType.VarChar, True))
                cmd.Parameters.Add(CreateParameter(PrmStationAlias, StnInfo.StationAlias, SqlDbType.VarChar, True))
                cnx.Open()
                ' True only when exactly one row was inserted; a database error such as a
                ' duplicate name is logged and returns False.
                Return cmd.ExecuteNonQuery = 1
            End Using
        Catch ex As Exception
            RenleTro.Logger.Log(RenleTro.Logger.LogLevel.Error, "Exception calling CreateNewStation: {0}", ex)
        End Try
        Return False
    End Function

    Private Sub LogDBFailure(TagObs As TagObservation)
        ' Writes the observation's properties to the tag-observation failure file; the string
        ' overload below writes to the SQL failure file instead.
        LogToFile(TagObsFailureFile, GetProperties(TagObs))
    End Sub

    Private Sub LogDBFailure(Message As String)
        LogToFile(SqlFailureFile, Message)
    End Sub

    Private Sub LogToFile(ByVal FileName As String, ByVal Message As String)
        Try
            If Not System.IO.Directory.Exists(TempDir) Then
                System.IO.Directory.CreateDirectory(TempDir)
            End If
            ' The name is FileName, an underscore, the UTC date as yyyyMMdd, then .csv, so all
            ' failures in one UTC day append to the same file and the next UTC day starts a new
            ' one.
            Dim sFilename As String = System.IO.Path.Combine(TempDir, FileName & "_" & Date.UtcNow.ToString("yyyyMMdd") & ".csv")
            ' The True argument opens the file for appending, creating it if it does not exist,
            ' and each message becomes one line.
            Using sWriter As New System.IO.StreamWriter(sFilename, True, System.Text.Encoding.UTF8)
                sWriter.WriteLine(Message)
            End Using
        Catch ex As Exception
            ' Any error while writing is only logged, so recording a failure never throws back
            ' into the insert that triggered it.
            RenleTro.Logger.Log(RenleTro.Logger.LogLevel.Error, "Exception trying to write failure to file: " & ex.Message)
        End Try
    End Sub

End Class
End Namespace
