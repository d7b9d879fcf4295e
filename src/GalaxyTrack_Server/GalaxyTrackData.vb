Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports RenleTro
Imports RenleTro.Logger
Imports RenleTro.GalaxyTrack.IxreLia.Core
Imports System.Data.SqlClient
Imports App2
Imports ErrorCode = RenleTro.GalaxyTrack.IxreLia.Core.GalaxyTrackData.ErrorCode


Namespace GalaxyTrack_Server
''' <summary>
''' Service side of IGalaxyTrackData. Every public operation follows one pattern: it takes the
''' caller's remote address as its station key and opens a new SqlConnection for that call alone. It
''' checks the connection with GalaxySqlServerOK, looks up the station row with GetStationMaster and
''' raises shared events for listeners. It then returns a reply stamped with the server's local
''' time.
''' </summary>
Public Class GalaxyTrackData
    Implements IGalaxyTrackData
    ''' <summary>
    ''' Last known reachability of the Galaxy database. It starts False, so the first successful
    ''' open counts as a change and raises GalaxySqlConnectionStateChange.
    ''' </summary>
    Private Shared _GalaxySQLConnectionIsOK As Boolean = False
    ''' <summary>
    ''' Last known reachability of the second configured database; updated only by
    ''' UpdatePRIVENORDbConnectionState.
    ''' </summary>
    Private Shared _MSPASSQLConnectionIsOK As Boolean = False
    ''' <summary>
    ''' One lock guards both state flags, so the compare, raise and assign steps in the Update
    ''' methods cannot interleave between concurrent service calls.
    ''' </summary>
    Private Shared ReadOnly _ConnectionStateLock As New Object
#Region "Events"
    Public Delegate Sub ClientConnectionChangeDelegate(StnMaster As StationMaster, IsLoggedOn As Boolean)
    Public Delegate Sub ClientStatusUpdatedDelegate(StnMaster As StationMaster, StnStatus As StationStatus)
    Public Delegate Sub ClientTransactionReceivedDelegate(StnMaster As StationMaster, TransactionType As String)
    Public Delegate Sub GalaxySqlConnectionStateChangeDelegate(IsOpen As Boolean, ErrMsg As String)
    Public Delegate Sub MSPASqlConnectionStateChangeDelegate(IsOpen As Boolean, ErrMsg As String)

    ''' <summary>
    ''' The events are Shared, so a handler attached once receives notifications from every service
    ''' instance. Each event is raised on the calling request's thread.
    ''' </summary>
    Public Shared Event ClientStatusUpdate As ClientStatusUpdatedDelegate
    Public Shared Event ClientTransactionReceived As ClientTransactionReceivedDelegate
    Public Shared Event ClientConnectionChanged As ClientConnectionChangeDelegate
    Public Shared Event GalaxySqlConnectionStateChange As GalaxySqlConnectionStateChangeDelegate
    Public Shared Event MSPASqlConnectionStateChange As MSPASqlConnectionStateChangeDelegate
#End Region

#Region "IGalaxyTrackData"
    ''' <summary>
    ''' Reports the hosting application's assembly version, not the version of any contract
    ''' assembly.
    ''' </summary>
    Public Function GetVersion() As String Implements IGalaxyTrackData.GetVersion
        Return My.Application.Info.Version.ToString()
    End Function
    ''' <summary>
    ''' Log-on succeeds only when the caller's address matches a station row. The database is opened
    ''' first, and an unreachable database gives GALAXY_DB_CONNECTION_FAILED without any lookup.
    ''' </summary>
    Public Function StationLogOn() As StationReply Implements IGalaxyTrackData.StationLogOn
        Dim sw As New Stopwatch : sw.Start()
        Dim clientID As String = GetClientID()
        ' Starting reply, pairing GENERAL_ERROR with the success message. It is returned as-is
        ' only if the station lookup yields Nothing.
        Dim rpy As StationReply = New StationReply(ErrorCode.GENERAL_ERROR, ERR_MSG_SUCCESS)
        Dim stnMstr As StationMaster = Nothing
        Using conn As New SqlConnection(ConnectionStrings.GetConnectionString())
            Dim ErrMsg As String = ""
            If GalaxySqlServerOK(conn, ErrMsg) Then
                ' Select Case True with a lone Case Else is a single-pass block. Each Exit Select
                ' leaves it early, as a break would, without nesting the later steps.
                Select Case True
                    Case Else
                        stnMstr = GetStationMaster(conn, clientID)
                        If stnMstr Is Nothing Then
                            Exit Select
                        End If
                        If stnMstr.IsError Then
                            rpy = New StationReply(stnMstr.ErrCode, stnMstr.ErrMsg)
                            Exit Select
                        End If
                        ' A found station replaces the error reply with its name, description, id,
                        ' alias and license.
                        rpy = New StationReply(stnMstr.Name, stnMstr.Description, stnMstr.StationID(), stnMstr.StationAlias, stnMstr.License)
                        ' Passes the new reply's own IsError as the logged-on flag instead of a
                        ' literal True.
                        RaiseEvent ClientConnectionChanged(stnMstr, Not rpy.IsError)
                End Select
            Else
                ' ErrMsg holds the exception text from GalaxySqlServerOK. It stays empty when Open
                ' did not throw but the connection still did not reach the Open state.
                rpy = New StationReply(ErrorCode.GALAXY_DB_CONNECTION_FAILED, ErrMsg)
            End If
        End Using
        sw.Stop()
        ' Logs the client address, the final code and message, and the elapsed milliseconds,
        ' whether the call succeeded or failed.
        logger.LogItem(LogLevel.Info, "StationLogon STN {0} [{1}, {2}] {3}", clientID, rpy.ErrCode, rpy.ErrMsg, sw.ElapsedMilliseconds)
        ' The time is set after logging and after the connection is closed, so it marks when the
        ' reply left the method.
        rpy.CurrentTime = Date.Now
        Return rpy
    End Function
    ''' <summary>
    ''' Same flow as StationLogOn, except that a found station always raises ClientConnectionChanged
    ''' with False.
    ''' </summary>
    Public Function StationLogOff() As StationReply Implements IGalaxyTrackData.StationLogOff
        Dim sw As New Stopwatch : sw.Start()
        Dim clientID As String = GetClientID()
        Dim rpy As StationReply = New StationReply(ErrorCode.GENERAL_ERROR, ERR_MSG_SUCCESS)
        Dim stnMstr As StationMaster = Nothing
        Using conn As New SqlConnection(ConnectionStrings.GetConnectionString())
            Dim ErrMsg As String = ""
            If GalaxySqlServerOK(conn, ErrMsg) Then
                Select Case True
                    Case Else
                        stnMstr = GetStationMaster(conn, clientID)
                        If stnMstr Is Nothing Then
                            Exit Select
                        End If
                        If stnMstr.IsError Then
                            rpy = New StationReply(stnMstr.ErrCode, stnMstr.ErrMsg)
                            Exit Select
                        End If
                        rpy = New StationReply(stnMstr.Name, stnMstr.Description, stnMstr.StationID(), stnMstr.StationAlias, stnMstr.License)
                        RaiseEvent ClientConnectionChanged(stnMstr, False)
                End Select
            Else
                rpy = New StationReply(ErrorCode.GALAXY_DB_CONNECTION_FAILED, ErrMsg)
            End If
        End Using
        sw.Stop()
        logger.LogItem(LogLevel.Info, "StationLogoff STN {0} [{1}, {2}] {3}", clientID, rpy.ErrCode, rpy.ErrMsg, sw.ElapsedMilliseconds)
        rpy.CurrentTime = Date.Now
        Return rpy
    End Function
    ''' <summary>
    ''' Status is not written to the database. A known station only lets the status reach
    ''' ClientStatusUpdate listeners, and this method writes no log line.
    ''' </summary>
    Public Function SetStationStatus(UpTime As System.TimeSpan, IsEnabled As Boolean, IsRunning As Boolean, ReaderOnLine As Boolean) As StationReply Implements IGalaxyTrackData.SetStationStatus
        Dim sw As New Stopwatch : sw.Start()
        Dim clientID As String = GetClientID()
        Dim rpy As StationReply = New StationReply(ErrorCode.TAG_ID_NOT_FOUND_IN_DATABASE, ERR_MSG_SUCCESS)
        Dim stnMstr As StationMaster = Nothing
        Using conn As New SqlConnection(ConnectionStrings.GetConnectionString())
            Dim ErrMsg As String = ""
            If GalaxySqlServerOK(conn, ErrMsg) Then
                Select Case True
                    Case Else
                        stnMstr = GetStationMaster(conn, clientID)
                        If stnMstr Is Nothing Then
                            Exit Select
                        End If
                        If stnMstr.IsError Then
                            rpy = New StationReply(stnMstr.ErrCode, stnMstr.ErrMsg)
                            Exit Select
                        End If
                        rpy = New StationReply(stnMstr.Name, stnMstr.Description, stnMstr.StationID(), stnMstr.StationAlias, stnMstr.License)
                        ' The status object is built from the raw parameters, so UpTime and the
                        ' flags reach handlers unchanged.
                        Dim stnStatus As StationStatus = New StationStatus(UpTime, IsEnabled, IsRunning, ReaderOnLine)
                        RaiseEvent ClientStatusUpdate(stnMstr, stnStatus)
                End Select
            Else
                ' Unlike log-on and log-off, this path uses the fixed connection-failed text
                ' rather than the exception message.
                rpy = New StationReply(ErrorCode.GALAXY_DB_CONNECTION_FAILED, ERR_MSG_CONNECTION_FAILED)
            End If
        End Using
        sw.Stop()
        rpy.CurrentTime = Date.Now
        Return rpy
    End Function
    ''' <summary>
    ''' Records one tag read for a known station. The reply keeps the station fields, but its code
    ''' and message describe the insert result.
    ''' </summary>
    Public Function LogTagObservation(TagObs As TagObservation) As StationReply Implements IGalaxyTrackData.LogTagObservation
        Dim sw As New Stopwatch : sw.Start()
        Dim clientID As String = GetClientID()
        Dim rpy As StationReply = New StationReply(ErrorCode.TAG_ID_NOT_FOUND_IN_DATABASE, ERR_MSG_SUCCESS)
        Dim stnMstr As StationMaster = Nothing
        Using conn As New SqlConnection(ConnectionStrings.GetConnectionString())
            Dim ErrMsg As String = ""
            If GalaxySqlServerOK(conn, ErrMsg) Then
                Select Case True
                    Case Else
                        stnMstr = GetStationMaster(conn, clientID)
                        ' The lookup result is used without a Nothing check. GetStationMaster as
                        ' written always returns an object, either a station or an error.
                        If stnMstr.IsError Then
                            rpy = New StationReply(stnMstr.ErrCode, stnMstr.ErrMsg)
                            Exit Select
                        End If
                        rpy = New StationReply(stnMstr.Name, stnMstr.Description, stnMstr.StationID(), stnMstr.StationAlias, stnMstr.License)
                        ' The event is raised before the insert, so listeners see the transaction
                        ' even when the insert then fails.
                        RaiseEvent ClientTransactionReceived(stnMstr, "TagObs")
                        ' Calls the private overload on the connection already opened here, so the
                        ' insert reuses it.
                        If LogTagObservation(conn, TagObs) Then
                            rpy.ErrCode = ErrorCode.LOG_TAG_OBSERVATION_SUCCESS
                            rpy.ErrMsg = ""
                            Exit Select
                        End If
                        rpy.ErrCode = ErrorCode.LOG_TAG_OBSERVATION_FAILED
                        rpy.ErrMsg = "LogTagObservation request failed"
                End Select
            Else
                rpy = New StationReply(ErrorCode.GALAXY_DB_CONNECTION_FAILED, ERR_MSG_CONNECTION_FAILED)
            End If
        End Using
        sw.Stop()
        logger.LogItem(LogLevel.Info, "LogTagObservation STN {0} {1}", clientID, sw.ElapsedMilliseconds)
        rpy.CurrentTime = Date.Now
        Return rpy
    End Function
    ''' <summary>
    ''' Runs the RET_PROC_MSG command on the caller's open connection. It returns True only when the
    ''' status read back by CheckReturnMsg equals SUCCESS. Any exception is logged and gives False.
    ''' </summary>
    Private Function LogTagObservation(conn As SqlConnection, TagObs As TagObservation) As Boolean
        Dim RetVal As Boolean = False
        Dim ErrMsg As String = ""
        Try
            Using dispCmd As SqlCommand = CreateCommand(RET_PROC_MSG, conn)
                dispCmd.Parameters.Add(New SqlParameter("@Timestamp", TagObs.Timestamp))
                ' The 96-bit EPC is sent as fixed-length binary of 12 bytes (96 / 8), after
                ' conversion by _byteArray2SqlBinary.
                dispCmd.Parameters.Add(New SqlParameter("@UserEpc96", SqlDbType.Binary, 12, ParameterDirection.Input, True, Nothing, Nothing, "", DataRowVersion.Default, _byteArray2SqlBinary(TagObs.S_EPC96())))
                If TagObs.UserId IsNot Nothing Then
                    ' The size converts the bit limit to bytes; a limit of 256 gives CInt(256 / 8)
                    ' = 32. The parameter is VarBinary, so shorter ids are sent at their own
                    ' length.
                    dispCmd.Parameters.Add(New SqlParameter("@UserId", SqlDbType.VarBinary, CInt(RFID_UID_LIMIT / 8), ParameterDirection.Input, True, Nothing, Nothing, "", DataRowVersion.Default, _byteArray2SqlBinary(TagObs.UserId())))
                Else
                    ' A missing id becomes SQL NULL through DBNull.Value, because a Nothing
                    ' parameter value would not be sent as NULL.
                    dispCmd.Parameters.Add(New SqlParameter("@UserId", DBNull.Value))
                End If
                dispCmd.Parameters.Add(New SqlParameter("@StationName", SqlDbType.VarChar, STN_NAMED_SIZE, ParameterDirection.Input, True, Nothing, Nothing, "", DataRowVersion.Default, TagObs.StationName))
                dispCmd.Parameters.Add(New SqlParameter("@ReaderId", SqlDbType.VarChar, STN_ALIAS_SIZE, ParameterDirection.Input, True, Nothing, Nothing, "", DataRowVersion.Default, TagObs.ReaderId))
                dispCmd.Parameters.Add(New SqlParameter("@Antenna", TagObs.Antenna))
                dispCmd.Parameters.Add(New SqlParameter("@Power", TagObs.Power))
                dispCmd.Parameters.Add(New SqlParameter("@ErrorCode", TagObs.ErrorCode))
                ' Code1 is sent as the bit flag IsIdAuthentic.
                dispCmd.Parameters.Add(New SqlParameter("@IsIdAuthentic", SqlDbType.Bit, 32, ParameterDirection.Input, True, Nothing, Nothing, "", DataRowVersion.Default, TagObs.Code1))
                dispCmd.Parameters.Add(New SqlParameter("@DeviceSerialNumber", SqlDbType.VarChar, STN_NAMED_SIZE, ParameterDirection.Input, True, Nothing, Nothing, "", DataRowVersion.Default, TagObs.DeviceSerialNumber))
                ' Checks the scalar result first, then the output parameters. The second check
                ' overwrites ErrMsg, and success is read from RetMessage.Code after both checks,
                ' not from ErrMsg.
                ErrMsg = CheckReturnMsg(dispCmd.ExecuteScalar())
                ErrMsg = CheckReturnMsg(dispCmd.Parameters)
                RetVal = (RetMessage.Code = ErrorCode.SUCCESS)
            End Using
        Catch ex As Exception
            logger.LogItem(LogLevel.Error, "LogTagObservation failed: {0}", ex)
        End Try
        If Not RetVal AndAlso ErrMsg Is Nothing Then
            ErrMsg = String.Format("Insert Failure {0}: {1}", TagObs.UserEpc96, TagObs.DeviceSerialNumber)
        End If
        Return RetVal
    End Function
    ''' <summary>
    ''' Maps a serial number to its EPC string. The whole method is inside Try, so any exception
    ''' becomes GENERAL_ERROR carrying the exception's message.
    ''' </summary>
    Public Function LookupEPCTagBySerialNumber(SerialNumber As String) As TagLookupReply Implements IGalaxyTrackData.LookupEPCTagBySerialNumber
        Dim sw As New Stopwatch : sw.Start()
        Dim clientID As String = GetClientID()
        ' This default is replaced on every path: by the not-found values, a found EPC, the
        ' connection failure or the catch.
        Dim rpy = New TagLookupReply(ErrorCode.TAG_ID_NOT_FOUND_IN_DATABASE, ERR_MSG_CONNECTION_FAILED)
        Try
            Using conn As New SqlConnection(ConnectionStrings.GetConnectionString())
                Dim ErrMsg As String = ""
                If GalaxySqlServerOK(conn, ErrMsg) Then
                    Select Case True
                        Case Else
                            Dim Epc As String = Nothing
                            Using cmd As SqlCommand = CreateCommand("spGetEpcTagBySerialNumber", conn)
                                cmd.Parameters.AddWithValue("@SerialNumber", SerialNumber)
                                ' No rows makes ExecuteScalar return Nothing, and CStr(Nothing) is
                                ' Nothing, which leads to not-found. A DBNull value makes CStr
                                ' throw InvalidCastException, which ends in the catch as
                                ' GENERAL_ERROR.
                                Epc = CStr(cmd.ExecuteScalar())
                                If Epc Is Nothing Then
                                    rpy.ErrCode = ErrorCode.TAG_ID_NOT_FOUND_IN_DATABASE
                                    rpy.ErrMsg = ERR_MSG_TAG_NOT_FOUND_IN_DB
                                    Exit Select
                                End If
                                rpy = New TagLookupReply(Epc)
                            End Using
                    End Select
                Else
                    rpy = New TagLookupReply(ErrorCode.GALAXY_DB_CONNECTION_FAILED, "Galaxy database connection failed")
                End If
            End Using
        Catch ex As Exception
            logger.LogItem(LogLevel.Error, "LookupEPCTagBySerialNumber failed: {0}", ex)
            rpy = New TagLookupReply(ErrorCode.GENERAL_ERROR, ex.Message)
        End Try
        sw.Stop()
        logger.LogItem(LogLevel.Info, "LookupTagbySerialNumber {0}  STN {1} {2}", SerialNumber, clientID, sw.ElapsedMilliseconds)
        Return rpy
    End Function
    ''' <summary>
    ''' Finds the station whose ReaderId equals stnAlias, which every caller fills with the remote
    ''' address. Only the first row is read. It never returns Nothing: a missing row gives
    ''' TAG_ID_NOT_FOUND_IN_DATABASE with a formatted message, and an exception gives GENERAL_ERROR.
    ''' </summary>
    Private Function GetStationMaster(conn As SqlConnection, stnAlias As String) As StationMaster
        Dim stnMstr As StationMaster = New StationMaster(ErrorCode.TAG_ID_NOT_FOUND_IN_DATABASE, String.Format(ERR_MSG_NOT_FOUND_IN_DB, "Station Master Table", stnAlias, ERR_MSG_sp_StationLogon))
        Try
            Using cmd As SqlCommand = CreateCommand("spGetStationMaster", conn)
                cmd.Parameters.Add(New SqlParameter("@ReaderId", SqlDbType.VarChar, STN_ALIAS_SIZE, ParameterDirection.Input, True, Nothing, Nothing, "", DataRowVersion.Default, stnAlias))
                Using reader As SqlDataReader = cmd.ExecuteReader()
                    ' reader.Read() is evaluated once as the first case. True advances to the
                    ' first row and takes that branch; False falls to Case Else.
                    Select Case True
                        Case reader.Read()
                            stnMstr = New StationMaster()
                            ' Each column goes through SanitizeString with a label. Description is
                            ' filled from the StationEmail column, not from a description column.
                            stnMstr.Name = SanitizeString(TypeSafeGetFirstFromReader(reader, "StationName"), "Name", True)
                            stnMstr.Description = SanitizeString(TypeSafeGetFirstFromReader(reader, "StationEmail"), "Description", True)
                            stnMstr.StationID = SanitizeString(TypeSafeGetFirstFromReader(reader, "StationId"), "StationID", True)
                            stnMstr.StationAlias = SanitizeString(TypeSafeGetFirstFromReader(reader, "ReaderId"), "Alias", True)
                            stnMstr.License = SanitizeString(TypeSafeGetFirstFromReader(reader, "License"), "LICENSE", True)
                        Case Else
                            stnMstr = New StationMaster(ErrorCode.TAG_ID_NOT_FOUND_IN_DATABASE, String.Format(ERR_MSG_NOT_FOUND_IN_DB, "Station Master Table", stnAlias, ERR_MSG_sp_StationLogon))
                    End Select
                End Using
            End Using
        Catch ex As Exception
            logger.LogItem(LogLevel.Error, "GetStationMaster failed: {0}", ex)
            stnMstr = New StationMaster(ErrorCode.GENERAL_ERROR, ex.Message)
        End Try
        Return stnMstr
    End Function
#End Region

#Region "Inventory"
    ''' <summary>
    ''' A Nothing list is treated as empty, so the reply stays LOG_INVENTORY_SUCCESS_BUT_EMPTY_LIST.
    ''' Each item runs the full LogInventoryObservation, including its own connection and station
    ''' lookup.
    ''' </summary>
    Public Function LogInventory(InventoryId As String, InventoryList() As InventoryObservation) As StationReply Implements IGalaxyTrackData.LogInventory
        Dim sw As New Stopwatch : sw.Start()
        Dim clientID As String = GetClientID()
        Dim rpy As StationReply = New StationReply(ErrorCode.LOG_INVENTORY_SUCCESS_BUT_EMPTY_LIST, ERR_MSG_SUCCESS)
        ' Each observation is saved under the inventory's id, as LogInventoryObservation saves one;
        ' the first that is not saved ends the list with its reply.
        For Each InventoryObs As InventoryObservation In If(InventoryList, New InventoryObservation() {})
            ' Overwrites InventoryId on the caller's own objects. Example: with three items where
            ' the second fails, that failure's reply is returned, the first row stays saved and
            ' the third is never tried.
            InventoryObs.InventoryId = InventoryId
            rpy = LogInventoryObservation(InventoryObs)
            If rpy.ErrCode <> ErrorCode.LOG_INVENTORY_SUCCESS Then Exit For
        Next
        sw.Stop()
        rpy.CurrentTime = Date.Now
        Return rpy
    End Function
    ''' <summary>
    ''' Checks the station on the primary connection but saves through SaveInventoryObservation,
    ''' which opens a separate connection from the fallback connection string.
    ''' </summary>
    Public Function LogInventoryObservation(InventoryObs As InventoryObservation) As StationReply Implements IGalaxyTrackData.LogInventoryObservation
        Dim sw As New Stopwatch : sw.Start()
        Dim clientID As String = GetClientID()
        Dim rpy As StationReply = New StationReply(ErrorCode.TAG_ID_NOT_FOUND_IN_DATABASE, ERR_MSG_SUCCESS)
        Dim stnMstr As StationMaster = Nothing
        Using conn As New SqlConnection(ConnectionStrings.GetConnectionString())
            Dim ErrMsg As String = ""
            If GalaxySqlServerOK(conn, ErrMsg) Then
                Select Case True
                    Case Else
                        stnMstr = GetStationMaster(conn, clientID)
                        If stnMstr Is Nothing Then
                            Exit Select
                        End If
                        If stnMstr.IsError Then
                            rpy = New StationReply(stnMstr.ErrCode, stnMstr.ErrMsg)
                            Exit Select
                        End If
                        ' Unlike LogTagObservation, the event here comes before the reply is
                        ' built. Both still come before the save.
                        RaiseEvent ClientTransactionReceived(stnMstr, "InventoryObs")
                        rpy = New StationReply(stnMstr.Name, stnMstr.Description, stnMstr.StationID(), stnMstr.StationAlias, stnMstr.License)
                        ' The save does not use conn; its success alone decides between
                        ' LOG_INVENTORY_SUCCESS and LOG_INVENTORY_FAILED.
                        If SaveInventoryObservation(InventoryObs) Then
                            rpy.ErrCode = ErrorCode.LOG_INVENTORY_SUCCESS
                            rpy.ErrMsg = ""
                            Exit Select
                        End If
                        rpy.ErrCode = ErrorCode.LOG_INVENTORY_FAILED
                        rpy.ErrMsg = "LogTagObservation request failed"
                End Select
            Else
                rpy = New StationReply(ErrorCode.GALAXY_DB_CONNECTION_FAILED, ERR_MSG_CONNECTION_FAILED)
            End If
        End Using
        sw.Stop()
        logger.LogItem(LogLevel.Info, "LogInventoryObservation STN {0} {1}", clientID, sw.ElapsedMilliseconds)
        rpy.CurrentTime = Date.Now
        Return rpy
    End Function
    ''' <summary>
    ''' Success means exactly one affected row. A return of 0, or -1 when the procedure reports no
    ''' counts, gives False. A connection that will not open also gives False without logging here,
    ''' since GalaxySqlServerOK has already logged it.
    ''' </summary>
    Private Function SaveInventoryObservation(invntryMsg As InventoryObservation) As Boolean
        Dim RetVal As Boolean = False
        Try
            Using conn As New SqlConnection(ConnectionStrings.GetFallbackConnectionString())
                Dim ErrMsg As String = ""
                If GalaxySqlServerOK(conn, ErrMsg) Then
                    Using dispCmd As SqlCommand = CreateCommand("spLogInventoryObservation", conn)
                        dispCmd.Parameters.Add(New SqlParameter("@InventoryId", SqlDbType.VarChar, STN_NAMED_SIZE, ParameterDirection.Input, True, Nothing, Nothing, "", DataRowVersion.Default, invntryMsg.InventoryId))
                        dispCmd.Parameters.Add(New SqlParameter("@SerialNumber", SqlDbType.VarChar, STN_NAMED_SIZE, ParameterDirection.Input, True, Nothing, Nothing, "", DataRowVersion.Default, invntryMsg.SerialNumber))
                        dispCmd.Parameters.Add(New SqlParameter("@ModelNumber", SqlDbType.VarChar, STN_NAMED_SIZE, ParameterDirection.Input, True, Nothing, Nothing, "", DataRowVersion.Default, invntryMsg.ModelNumber))
                        dispCmd.Parameters.Add(New SqlParameter("@Quantity", invntryMsg.Quantity))
                        dispCmd.Parameters.Add(New SqlParameter("@Location", SqlDbType.VarChar, STN_NAMED_SIZE, ParameterDirection.Input, True, Nothing, Nothing, "", DataRowVersion.Default, invntryMsg.Location))
                        dispCmd.Parameters.Add(New SqlParameter("@ScanTimestamp", invntryMsg.ScanTimestamp))
                        RetVal = (dispCmd.ExecuteNonQuery() = 1)
                    End Using
                End If
            End Using
        Catch ex As Exception
            logger.LogItem(LogLevel.Error, "LogInventoryObservation {0} failed: {1}", invntryMsg.ToString(), ex)
        End Try
        Return RetVal
    End Function
#End Region

#Region "GalaxySqlServerOK"

    ''' <summary>
    ''' Opens and closes a connection to the fallback database just to test it. The check also
    ''' updates the shared state flags when the connection string matches a configured server.
    ''' </summary>
    Friend Shared Function TestSecondarySqlConnection() As Boolean
        Dim RetVal As Boolean = True
        Using conn As New SqlConnection(ConnectionStrings.GetFallbackConnectionString())
            Dim ErrMsg As String = ""
            RetVal = GalaxySqlServerOK(conn, ErrMsg)
        End Using
        Return RetVal
    End Function
    ''' <summary>
    ''' Same test against the primary connection string. The initial True is always replaced by the
    ''' result of GalaxySqlServerOK.
    ''' </summary>
    Friend Shared Function TestPrimarySqlConnection() As Boolean
        Dim RetVal As Boolean = True
        Using conn As New SqlConnection(ConnectionStrings.GetConnectionString())
            Dim ErrMsg As String = ""
            RetVal = GalaxySqlServerOK(conn, ErrMsg)
        End Using
        Return RetVal
    End Function
    ''' <summary>
    ''' Raises the event only on a change of state. It runs inside the lock and before the flag is
    ''' assigned, so handlers run while the old value is still stored.
    ''' </summary>
    Private Shared Sub UpdateGalaxyDbConnectionState(IsOK As Boolean, ErrMsg As String)
        SyncLock _ConnectionStateLock
            If _GalaxySQLConnectionIsOK <> IsOK Then
                RaiseEvent GalaxySqlConnectionStateChange(IsOK, ErrMsg)
                _GalaxySQLConnectionIsOK = IsOK
            End If
        End SyncLock
    End Sub
    ''' <summary>
    ''' Same change-only rule for the second database's flag, under the same shared lock.
    ''' </summary>
    Private Shared Sub UpdatePRIVENORDbConnectionState(IsOK As Boolean, ErrMsg As String)
        SyncLock _ConnectionStateLock
            If _MSPASSQLConnectionIsOK <> IsOK Then
                RaiseEvent MSPASqlConnectionStateChange(IsOK, ErrMsg)
                _MSPASSQLConnectionIsOK = IsOK
            End If
        End SyncLock
    End Sub
    ''' <summary>
    ''' Opens the caller's connection and leaves closing it to the caller's Using block. The
    ''' connection string is matched, ignoring case, against the two configured server strings to
    ''' pick which state flag to update. A string matching neither updates no flag and raises no
    ''' event.
    ''' </summary>
    Private Shared Function GalaxySqlServerOK(conn As IDbConnection, Optional ByRef ErrMsg As String = "") As Boolean
        Dim RetVal As Boolean = True
        ' The connection string is read before Open, because SqlConnection can drop the password
        ' from ConnectionString once opened, and the comparison below would then fail.
        Dim ConnectionString As String = conn.ConnectionString
        Try
            conn.Open()
            RetVal = (conn.State = System.Data.ConnectionState.Open)
        Catch ex As Exception
            RetVal = False
            ' ErrMsg is set only on an exception; on success it keeps whatever the caller passed
            ' in.
            ErrMsg = ex.Message
            logger.LogItem(LogLevel.Error, "GalaxySqlServerOK failed: {0}", ex.Message)
        End Try
        If String.Compare(ConnectionString, App.Configuration.GalaxySqlDataServer, True) = 0 Then
            UpdateGalaxyDbConnectionState(RetVal, ErrMsg)
        ElseIf String.Compare(ConnectionString, App.Configuration.PRIVENORSqlDataServer, True) = 0 Then
            UpdatePRIVENORDbConnectionState(RetVal, ErrMsg)
        End If
        Return RetVal
    End Function
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Uses the remote endpoint's IP address as the station key, so a station is recognised only by
    ''' the address it calls from. The method needs an active WCF call: outside one,
    ''' OperationContext.Current is Nothing and this line throws.
    ''' </summary>
    Private Function GetClientID() As String
        Return TryCast(OperationContext.Current.IncomingMessageProperties(RemoteEndpointMessageProperty.Name), RemoteEndpointMessageProperty).Address
    End Function
#End Region

End Class
End Namespace
