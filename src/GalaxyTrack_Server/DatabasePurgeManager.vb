' Runs a background thread that deletes old rows from the EventLog and TagObservationLog tables in
' batches, each table with its own retention in days. The thread waits on three handles: shutdown,
' a configuration refresh signalled by UpdateConfig, and a purge request signalled by the timer's
' Elapsed handler. A purge walks the command list built by UpdateConfiguration, calls PurgeTable
' for each entry on one shared connection, and then moves the timer to the next 00:01. InitManager
' must run before the wait loop because it creates _Run and _Timer, which the purge and shutdown
' use.
Imports System.Timers
Imports System.Threading
Imports RenleTro.Logger

Namespace GalaxyTrack_Server
Public Class DatabasePurgeManager
    Inherits RenleTro.Threading.ThreadManager

    Private _Timer As System.Timers.Timer
    Private m_PurgeRunning As Boolean = False

    Private _Run As ManualResetEvent
    Private _UpdateConfig As AutoResetEvent
    Private _PurgeNow As AutoResetEvent


    ''' <summary>
    ''' Key is a delete command's text and value is its retention in days; since the keys are the
    ''' two constants, each table appears at most once, and Clear runs before every rebuild so Add
    ''' never meets a duplicate.
    ''' </summary>
    Private _PurgeList As SortedList(Of String, Integer)

    Private Const POST_ELT_CMD As String = "DELETE TOP (@batch) EventLog " & _
                                           "WHERE Timestamp < @purgeDate " & _
                                           "SELECT @rowCnt=@@ROWCOUNT"

    Private Const POST_TOL_CMD As String = "DELETE TOP (@batch) TagObservationLog " & _
                                           "WHERE Timestamp < @purgeDate " & _
                                           "SELECT @rowCnt=@@ROWCOUNT"

    Private Shared ReadOnly _Instance As New DatabasePurgeManager

    ''' <summary>
    ''' Returns the sole instance of the purge manager
    ''' </summary>
    Public Shared Function GetInstance() As DatabasePurgeManager
        Return _Instance
    End Function

    Public Sub New()
        MyBase.New()

        ' When AllowInitialRun is set, both events start signalled, so the first pass reloads the
        ' configuration and the next pass runs a purge.
        _UpdateConfig = New AutoResetEvent(My.Settings.AllowInitialRun)
        _PurgeNow = New AutoResetEvent(My.Settings.AllowInitialRun)
        _PurgeList = New SortedList(Of String, Integer)
    End Sub

#Region "Implements Base Class"

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "Database Purge Manager"
        End Get
    End Property

    Public Sub UpdateConfig()
        _UpdateConfig.Set()
    End Sub

    Protected Overrides Sub ThreadMain()

        Log(LogLevel.Debug, "Started Thread " & Me.Name)
        InitManager()

        ' WaitAny returns the lowest signalled index, so shutdown takes priority over a config
        ' refresh, which takes priority over a purge.
        Dim waitHndls(2) As WaitHandle
        waitHndls(0) = Me.ShutdownEvent
        waitHndls(1) = Me._UpdateConfig
        waitHndls(2) = Me._PurgeNow

        Dim rtn As Integer = WaitHandle.WaitTimeout

        While True

            If Me.ShutdownEvent.WaitOne(0, False) Then
                ' shutdown event
                Exit While
            End If

            rtn = WaitHandle.WaitAny(waitHndls)

            ' Wait handle activity list
            '--------------------------
            Select Case rtn
                ' Case 0 only ends this pass; leaving the loop relies on the shutdown check at the
                ' top.
                Case 0
                    ' shutdown event
                Case 1
                    ' config values updated
                    UpdateConfiguration()
                Case 2
                    ' run the purge now
                    PerformDatabasePurge()
            End Select
        End While

        ShutdownManager()
        Log(LogLevel.Debug, "Exited Thread " & Me.Name)
    End Sub

    Protected Sub InitManager()
        Log(LogLevel.Debug, "Initializing " & Me.Name & " Manager")

        UpdateConfiguration()

        ' Starts signalled so a purge is not held up; ShutdownManager resets it, and any purge
        ' that starts after that blocks at its WaitOne.
        _Run = New ManualResetEvent(True)

        ' The first tick comes 60 seconds after start; each purge then replaces the interval with
        ' the time left until the next 00:01.
        _Timer = New Timers.Timer(60000)
        AddHandler _Timer.Elapsed, AddressOf CheckPurge
        _Timer.AutoReset = True

        _Timer.Enabled = Not My.Settings.DatabasePurge_DisableTimer
    End Sub

    Protected Sub ShutdownManager()
        Log(LogLevel.Debug, "Shutting Down " & Me.Name & " Manager")

        _Run.Reset()
        _Timer.Dispose()
    End Sub

#End Region

    Private Sub UpdateConfiguration()
        _PurgeList.Clear()

        If App.Configuration.EventLogPurgeDays > 0 Then
            _PurgeList.Add(POST_ELT_CMD, App.Configuration.EventLogPurgeDays)
        End If

        If App.Configuration.TagObservationLogPurgeDays > 0 Then
            _PurgeList.Add(POST_TOL_CMD, App.Configuration.TagObservationLogPurgeDays)
        End If

    End Sub

    Private Sub PerformDatabasePurge()
        Dim Source As IDbConnection
        Dim purgeDate As Date

        _Run.WaitOne()
        m_PurgeRunning = True

        Source = SQLHelper.GetConnection

        Try
            ' Each cutoff is now minus the retention days, e.g. 30 days at 10:00 removes rows
            ' older than 10:00 thirty days earlier. PurgeTable closes the connection and reopens
            ' it when closed, so one connection serves every table.
            For Each cmd In _PurgeList
                'calc the purge date for this event log
                PurgeTable(Source, cmd.Key, My.Settings.Db_PurgeBatchSize, Date.Now.Subtract(New TimeSpan(cmd.Value, 0, 0, 0)))
            Next

        Finally
            If Not Source Is Nothing Then
                Source.Dispose()
                Source = Nothing
            End If
        End Try

        purgeDate = Date.Now
        Dim currentTime As TimeSpan = Date.Now.TimeOfDay

        ' At 00:00:30 the time of day is under one minute, so the next run is today at 00:01; at
        ' 14:00 it is tomorrow at 00:01, about 10 hours 1 minute away.
        If currentTime.CompareTo(New TimeSpan(0, 1, 0)) >= 0 Then
            'already past today's purge time, schedule for tomorrow
            purgeDate = Date.Now.AddDays(1).Date.AddMinutes(1)
        Else
            purgeDate = Date.Now.Date.AddMinutes(1)
        End If

        _Timer.Interval = (purgeDate - Date.Now).TotalMilliseconds

        _Timer.Enabled = Not My.Settings.DatabasePurge_DisableTimer

        _Run.Set()
        m_PurgeRunning = False
    End Sub

    ''' <summary>
    ''' Raised on a timer thread; it only signals, so the purge itself runs on the manager's thread.
    ''' </summary>
    Private Sub CheckPurge(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)

        _PurgeNow.Set()

    End Sub

    ''' <summary>
    ''' Returns True only when every batch has run and the transaction commits; errors are logged
    ''' and give False. All batches for one table share one transaction, so a failure rolls back
    ''' that table's deletes.
    ''' </summary>
    Public Shared Function PurgeTable(ByVal Source As IDbConnection, ByVal DeleteSqlCmd As String, ByVal BatchCount As Integer, ByVal PurgeDate As Date) As Boolean
        Dim rtn As Boolean = False

        Try
            If Source.State = ConnectionState.Closed Then
                Source.Open()
            End If

            Dim cmd As IDbCommand
            Dim param_batch As IDbDataParameter
            Dim param_purgeDate As IDbDataParameter
            Dim param_rowcnt As IDbDataParameter

            cmd = Source.CreateCommand
            cmd.CommandText = DeleteSqlCmd

            param_batch = cmd.CreateParameter
            param_batch.ParameterName = "@batch"
            param_batch.Value = BatchCount

            param_purgeDate = cmd.CreateParameter
            param_purgeDate.ParameterName = "@purgeDate"
            param_purgeDate.DbType = DbType.DateTime
            param_purgeDate.Value = PurgeDate

            param_rowcnt = cmd.CreateParameter
            param_rowcnt.ParameterName = "@rowCnt"
            param_rowcnt.Direction = ParameterDirection.Output
            param_rowcnt.Value = BatchCount

            cmd.Parameters.Add(param_batch)
            cmd.Parameters.Add(param_purgeDate)
            cmd.Parameters.Add(param_rowcnt)

            ' rc starts equal to BatchCount so the loop runs at least once; with a batch of 1000
            ' and 2500 old rows it deletes 1000, 1000, then 500 and stops.
            Dim rc As Integer = BatchCount
            Dim trans As IDbTransaction = Source.BeginTransaction

            Try
                cmd.Transaction = trans
                While BatchCount = rc
                    cmd.ExecuteNonQuery()
                    rc = CInt(CType(cmd.Parameters("@rowCnt"), IDbDataParameter).Value)
                End While

                trans.Commit()

                rtn = True
            Catch ex As Exception
                Log(LogLevel.Error, "PurgeTable Failed: {0}", ex)
                Try
                    trans.Rollback()
                Catch ex1 As Exception
                    Log(LogLevel.Error, "Purge Rollback Failed: {0}", ex1)
                    Debug.Assert(False)
                End Try
                Debug.Assert(False)
            End Try
        Catch ex As Exception
            Log(LogLevel.Error, "PurgeTable Exception: {0}", ex)
            Debug.Assert(False)
        Finally
            ' The connection is closed after every call, so the next PurgeTable call reopens it
            ' through the state check above.
            Source.Close()
        End Try

        Return rtn
    End Function

End Class
End Namespace
