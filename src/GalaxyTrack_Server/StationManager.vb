' Keeps the server's in-memory station list in step with the database and turns client
' notifications into station events. One shared instance runs a worker loop in ThreadMain. That
' loop loads the stations at start and then waits on three signals: a list-reload request, an idle
' check fed by a five-second timer, and shutdown. The client status, transaction and connection
' callbacks find a station by its normalized IP address and either update it or, for an unknown
' address, request a reload. Every touch of the station list locks mStnInfoList, and each add or
' remove raises StationAdded or StationRemoved.
Imports System.Net
Imports System.Timers
Imports System.Threading
Imports RenleTro.Threading
Imports RenleTro.Logger
Imports RenleTro.GalaxyTrack.IxreLia.Core

Namespace GalaxyTrack_Server
Public Class StationManager
  Inherits ThreadManager

  Private Const SND_COMMAND_TIMEOUT As Integer = 50 * SECOND_MILLISECONDS         ' milliseconds
  Private Const DELETE_RECORDS_TIMEOUT As Integer = 45 * SECOND_MILLISECONDS


  Public Delegate Sub StationUpdateDelegate(ByVal StnInfo As StationInfo)
  Public Event StationAdded As StationUpdateDelegate
  Public Event StationModified As StationUpdateDelegate
  Public Event StationRemoved As StationUpdateDelegate

  'Raised when a connection to a client has been established or lost
  Public Delegate Sub StationConnectionStatusChangedDelegate(ByVal StnInfo As StationInfo)
  Public Event StationConnectionStatusChanged As StationConnectionStatusChangedDelegate

  'Raised when the client has changed IsEnabled, IsRunning or ReaderIsOnLine Status variables
  Public Delegate Sub StationStatusChangedDelegate(ByVal StnInfo As StationInfo)
  Public Event StationStatusChanged As StationStatusChangedDelegate

  Protected mShutdownInProgress As Boolean

  ''' <summary>
  ''' Created when the class is first used, and GetInstance always returns this object, so every
  ''' caller shares one station list and one set of events.
  ''' </summary>
  Private Shared ReadOnly mInstance As New StationManager

  ''' <summary>
  ''' Returns the sole instance of the station manager
  ''' </summary>
  Public Shared Function GetInstance() As StationManager
    Return mInstance
  End Function

  Protected mDBMgr As DBManager
  ''' <summary>
  ''' Doubles as the lock object for all list access; ClientAddress is the key used to match entries
  ''' against the database and against client callbacks.
  ''' </summary>
  Protected mStnInfoList As New List(Of StationInfo)
  ''' <summary>
  ''' Manual-reset, so it stays signalled until ThreadMain resets it; several Set calls made before
  ''' the worker wakes collapse into a single reload.
  ''' </summary>
  Protected mUpdateStationList As New ManualResetEvent(False)
  ''' <summary>
  ''' Set by the five-second timer, so the idle check runs on the worker thread rather than on the
  ''' timer's thread.
  ''' </summary>
  Protected mCheckForIdleStationsEvent As New ManualResetEvent(False)
  Protected mCheckForIdleStationsTimer As System.Timers.Timer


  Public Function GetStationList() As List(Of StationInfo)
    Dim StnInfoList As List(Of StationInfo)
    StnInfoList = New List(Of StationInfo)
    ' Copies the references under the lock so callers can enumerate the result while the worker
    ' adds or removes stations; the StationInfo objects themselves are shared.
    SyncLock (mStnInfoList)
      StnInfoList.AddRange(mStnInfoList)
    End SyncLock
    Return StnInfoList
  End Function


  Public Sub UpdateStationList()
    ' Only signals the worker; the database reload happens later in ResetAllStations on the worker
    ' thread, not on the caller's.
    mUpdateStationList.Set()
  End Sub


  Public Overrides ReadOnly Property Name() As String
    Get
      Return "Station Manager"
    End Get
  End Property


  Protected Overrides Sub ThreadMain()
    Dim bRunning As Boolean
    Dim bRC As Boolean

    InitManager()

    bRC = False
    bRunning = False

    'Wait for thread to shutdown
    While bRunning = True And bRC = True
      bRunning = HasShutdownRequest
      If Not bRunning Then
        If mEvntShutdown.WaitOne(ThreadSuspendTime, True) Then
          bRC = True
        End If
      End If
    End While

    ' Used only for the blocking WaitAny once all three polls time out; its returned index is
    ' ignored and the next pass polls again.
    Dim wHandles() As WaitHandle = {mUpdateStationList, mCheckForIdleStationsEvent, mEvntShutdown}

    While Not bRC
      ' The polls run in a fixed order: a pending reload is served before an idle check, and
      ' shutdown is noticed only when neither is signalled. Each poll waits up to POLL_WAIT_TIME.
      If mUpdateStationList.WaitOne(POLL_WAIT_TIME, True) Then
        ' Reset before handling, so a Set arriving during the reload is kept for the next pass
        ' instead of being erased.
        mUpdateStationList.Reset()
        ResetAllStations()

      ElseIf mCheckForIdleStationsEvent.WaitOne(POLL_WAIT_TIME, True) Then
        mCheckForIdleStationsEvent.Reset()
        CheckForIdleStations()

      Else
        If mEvntShutdown.WaitOne(POLL_WAIT_TIME, True) Then
          bRC = True
          Exit While
        End If
        ' Blocks until any of the three events is signalled; the loop then re-polls to find which
        ' one it was.
        WaitHandle.WaitAny(wHandles)
      End If
    End While

    ShutdownManager()
  End Sub 'ThreadMain


  Protected Function InitManager() As Boolean
    Dim bRC As Boolean

    bRC = True

    Logger.LogMessage(LogLevel.Info, "Initializing")


    'Init and reserve station slots
    mDBMgr = DBManager.Instance

    ' On failure the DB reference is dropped and neither the client handlers nor the idle timer
    ' are set up; ThreadMain ignores the False result.
    If Not InitializeAllStations() Then
      mDBMgr = Nothing

      bRC = False

    Else
      AddHandler GalaxyTrackData.ClientStatusUpdate, AddressOf OnClientStatusUpdated
      AddHandler GalaxyTrackData.ClientTransactionReceived, AddressOf OnClientTransactionReceived
      AddHandler GalaxyTrackData.ClientConnectionChanged, AddressOf OnClientConnectionChanged


      ' AutoReset makes it fire every 5 s; its Elapsed handler only sets
      ' mCheckForIdleStationsEvent.
      mCheckForIdleStationsTimer = New System.Timers.Timer(5 * SECOND_MILLISECONDS)
      mCheckForIdleStationsTimer.AutoReset = True
      mCheckForIdleStationsTimer.Enabled = True
      AddHandler mCheckForIdleStationsTimer.Elapsed, AddressOf OnCheckForIdleStationsTimerElapsed

      bRC = True
    End If

    Return bRC
  End Function 'InitManager


  Protected Sub ShutdownManager()
    'Prevent any further database access during shutdown
    mShutdownInProgress = True

    ' Detached before the list is emptied so later client notifications no longer reach this
    ' manager.
    RemoveHandler GalaxyTrackData.ClientStatusUpdate, AddressOf OnClientStatusUpdated
    RemoveHandler GalaxyTrackData.ClientTransactionReceived, AddressOf OnClientTransactionReceived
    RemoveHandler GalaxyTrackData.ClientConnectionChanged, AddressOf OnClientConnectionChanged
    If Not mCheckForIdleStationsTimer Is Nothing Then mCheckForIdleStationsTimer.Dispose()

    ' Only logs each station name; no connection is closed here.
    CloseAllStations()

    'Remove all stations from service
    RemoveAllStations()

    Logger.LogMessage(LogLevel.Info, "Shutdown complete")
    mDBMgr = Nothing
  End Sub


  Protected Function InitializeAllStations() As Boolean
    Dim bRC As Boolean
    Dim StnList As List(Of StationMaster)

    bRC = True

    ' An empty database list still returns True and only an exception gives False. A non-empty
    ' list replaces mStnInfoList with a new list object and raises StationAdded for each entry in
    ' database order.
    Try
      'Initialize the list of stations from the database.
      StnList = mDBMgr.GetStationList
      ' An empty database list leaves the current list untouched; stations added later come with
      ' the next reload.
      If StnList.Count > 0 Then
        mStnInfoList = New List(Of StationInfo)
        For Each StnCfg As StationMaster In StnList
          Dim StnInfo As StationInfo
          StnInfo = New StationInfo(StnCfg)
          mStnInfoList.Add(StnInfo)
          RaiseEvent StationAdded(StnInfo)
        Next
        bRC = True
      Else
        bRC = True
      End If
    Catch Ex As Exception
      Logger.LogMessage(LogLevel.Exception, "Error initializing receivers: {0}", Ex)
      bRC = False
      Logger.LogStackFrame()
    End Try

    Return bRC
  End Function 'InitializeAllStations

  ''' <summary>
  ''' Reconciles the list with the database in three passes under the lock: update or flag existing
  ''' stations, remove the flagged ones, then add new addresses. With A and B loaded and the
  ''' database holding B and C, A is removed, B is kept, and C is added. B is also modified if
  ''' CompareDetailFields says so.
  ''' </summary>
  Protected Sub ResetAllStations()
    Dim StnList As List(Of StationMaster)
    Dim RemovedStnInfoList As List(Of StationInfo)

    Try
      SyncLock (mStnInfoList)
        StnList = mDBMgr.GetStationList
        RemovedStnInfoList = New List(Of StationInfo)

        'find modified or removed stations from list
        For Each StnInfo As StationInfo In mStnInfoList
          Dim bFound As Boolean = False
          Dim StnNewCfg As StationMaster

          For Each StnNewCfg In StnList
            If StnNewCfg.ClientAddress = StnInfo.StnMaster.ClientAddress Then
              ' When CompareDetailFields returns True, only Name, Description and StationAlias are
              ' copied into the existing StnMaster; the StationInfo and its status stay the same
              ' object.
              If StnNewCfg.CompareDetailFields(StnInfo.StnMaster) Then
                StnInfo.StnMaster.Name = StnNewCfg.Name
                StnInfo.StnMaster.Description = StnNewCfg.Description
                StnInfo.StnMaster.StationAlias = StnNewCfg.StationAlias
                RaiseEvent StationModified(StnInfo)
              End If
              bFound = True
              Exit For
            End If
          Next
          If Not bFound Then
            ' Collected rather than removed here because mStnInfoList is being enumerated by the
            ' enclosing For Each.
            RemovedStnInfoList.Add(StnInfo)
          End If
        Next

        'Remove configurations that were removed from the database.
        For Each StnInfo As StationInfo In RemovedStnInfoList
          mStnInfoList.Remove(StnInfo)
          ' Raised while the lock is held; Monitor locks are re-entrant, so a handler on this
          ' thread may call GetStationList, while other threads wait until the reload ends.
          RaiseEvent StationRemoved(StnInfo)
        Next

        'Add new configurations
        For Each StnNewCfg As StationMaster In StnList
          Dim bFound As Boolean = False

          For Each StnInfo As StationInfo In mStnInfoList
            ' Runs after the removals, so it only searches stations that still exist in the
            ' database.
            If StnNewCfg.ClientAddress = StnInfo.StnMaster.ClientAddress Then
              bFound = True
              Exit For
            End If
          Next

          If Not bFound Then
            Dim StnInfo As StationInfo

            StnInfo = New StationInfo(StnNewCfg)
            mStnInfoList.Add(StnInfo)
            RaiseEvent StationAdded(StnInfo)
          End If
        Next
      End SyncLock
    Catch Ex As Exception
      Logger.LogMessage(LogLevel.Exception, "Error resetting receivers: {0}", Ex)
      Logger.LogStackFrame()
    End Try
  End Sub 'ResetAllStations

  Protected Sub CloseAllStations()
    Try
      SyncLock (mStnInfoList)
        ' Iterates under the lock only to log a line per station.
        For Each StnInfo As StationInfo In mStnInfoList
          Logger.LogMessage(LogLevel.Debug2, "Shutdown StationConnection to {0}.", StnInfo.StnMaster.Name)
        Next
      End SyncLock
    Catch Ex As Exception
      Logger.LogMessage(LogLevel.Exception, "Error closing connection for all stations: {0}", Ex)
      Logger.LogStackFrame()
    End Try
  End Sub

  Protected Sub RemoveAllStations()
    SyncLock (mStnInfoList)
      While mStnInfoList.Count > 0
        ' Raised before RemoveAt, so the station is still in the list when handlers run; removing
        ' index 0 until empty clears the list in its original order.
        RaiseEvent StationRemoved(mStnInfoList(0))
        mStnInfoList.RemoveAt(0)
      End While
    End SyncLock
  End Sub


  Protected Sub CheckForIdleStations()
    Dim CurrentTime As DateTime
    Dim IdleStartTime As DateTime

    Try
      CurrentTime = DateTime.Now
      ' A station counts as idle when LastTxTime is at or before one minute ago. Its last
      ' transmission 61 s ago makes it idle; 30 s ago does not. Uninitialized stations are
      ' skipped.
      IdleStartTime = CurrentTime.AddMinutes(-1)

      SyncLock mStnInfoList
        For Each StnInfo As StationInfo In mStnInfoList
          If StnInfo.IsInitialized Then
            If StnInfo.LastTxTime.CompareTo(IdleStartTime) <= 0 Then
              Dim m_StnStatus As StationStatus
              ' Goes through a copy with IsOnLine False so OnStationStatusUpdate can compare it
              ' with the current status and raise events only when IsUpdated reports a change.
              m_StnStatus = New StationStatus
              Call m_StnStatus.Copy(StnInfo.StnStatus)
              m_StnStatus.IsOnLine = False
              OnStationStatusUpdate(StnInfo, m_StnStatus)
            End If
          End If
        Next
      End SyncLock
    Catch Ex As Exception
      Logger.LogMessage(LogLevel.Exception, "Error resetting receivers: {0}", Ex)
      Logger.LogStackFrame()
    End Try
  End Sub

  Protected Function LookupStationByIPAddress(ByVal IPAdrs As String) As StationInfo
    Try
      Try
        ' Parsing and re-printing gives the canonical text form, which matches only if
        ' ClientAddress is stored the same way. Unparseable text becomes the text of
        ' IPAddress.None, which finds a station only if one is stored under that address.
        IPAdrs = IPAddress.Parse(IPAdrs).ToString
      Catch Ex As Exception
        IPAdrs = IPAddress.None.ToString
        Logger.LogStackFrame()
      End Try

      SyncLock mStnInfoList
        For Each StnInfo As StationInfo In mStnInfoList
          If StnInfo.StnMaster.ClientAddress = IPAdrs Then
            ' Returning inside SyncLock still releases the lock; Nothing is returned when no
            ' station matches or an exception occurs.
            Return StnInfo
          End If
        Next
      End SyncLock
    Catch Ex As Exception
      Logger.LogMessage(LogLevel.Exception, "Error looking up station configuration by IP address: {0}", Ex)
      Logger.LogStackFrame()
    End Try

    Return Nothing
  End Function 'LookupStationByIPAddress


  Protected Sub OnStationStatusEvent(ByVal StnStatusEvent As StationStatusEvent)
    If Not (StnStatusEvent Is Nothing) Then
      Try
        Dim StnInfo As StationInfo

        StnInfo = LookupStationByIPAddress(StnStatusEvent.StnConfig.ClientAddress)

        ' An unknown address is dropped silently here, unlike the client callbacks, which request
        ' a reload.
        If Not StnInfo Is Nothing Then

          'Update to the latest station status.
          StnInfo.StnStatus = StnStatusEvent.NewStatus

          'Log any change in station status
          LogStationStatusEvent(StnStatusEvent)

          'Determine if any higher level change to the stations status
          If StnStatusEvent.IsEnabledChanged Or _
              StnStatusEvent.IsRunningChanged Or _
              StnStatusEvent.ReaderOnLineChanged _
          Then
            ' Independent of the connection event below: one status event can raise both when, for
            ' example, IsOnLine and IsRunning change together.
            RaiseEvent StationStatusChanged(StnInfo)
          End If
          If StnStatusEvent.IsOnLineChanged Then
            RaiseEvent StationConnectionStatusChanged(StnInfo)
          End If
        End If
      Catch Ex As Exception
        Logger.LogMessage(LogLevel.Exception, "Error updating stations: {0}", Ex)
        Logger.LogStackFrame()
      End Try
    End If
  End Sub

  ''' <summary>
  ''' Online and enabled transitions are logged at Debug1; reader power and reader online
  ''' transitions at Info.
  ''' </summary>
  Protected Sub LogStationStatusEvent(ByVal StnStatusEvent As StationStatusEvent)
    Dim Msg As String

    'Log any change in station status
    If StnStatusEvent.IsOnLineChanged Then
      If StnStatusEvent.NewStatus.IsOnLine Then
        Msg = String.Format("BMRS Online: {0}", StnStatusEvent.StnConfig.Name)
      Else
        Msg = String.Format("BMRS Offline: {0}", StnStatusEvent.StnConfig.Name)
      End If
      Logger.LogMessage(LogLevel.Debug1, Msg)
    End If
    If StnStatusEvent.IsEnabledChanged Then
      If StnStatusEvent.NewStatus.IsEnabled Then
        Msg = String.Format("BMRS activated: {0}", StnStatusEvent.StnConfig.Name)
      Else
        Msg = String.Format("BMRS deactivated: {0}", StnStatusEvent.StnConfig.Name)
      End If
      Logger.LogMessage(LogLevel.Debug1, Msg)
    End If
    If StnStatusEvent.IsRunningChanged Then
      If StnStatusEvent.NewStatus.IsRunning Then
        Msg = String.Format("BMRS readers powered: {0}", StnStatusEvent.StnConfig.Name)
      Else
        Msg = String.Format("BMRS readers un-powered: {0}", StnStatusEvent.StnConfig.Name)
      End If
      Logger.LogMessage(LogLevel.Info, Msg)
    End If
    If StnStatusEvent.ReaderOnLineChanged Then
      If StnStatusEvent.NewStatus.ReaderIsOnLine Then
        Msg = String.Format("BMRS readers online: {0}", StnStatusEvent.StnConfig.Name)
      Else
        Msg = String.Format("BMRS readers offline: {0}", StnStatusEvent.StnConfig.Name)
      End If
      Logger.LogMessage(LogLevel.Info, Msg)
    End If
  End Sub

  Protected Sub OnStationStatusUpdate(ByVal StnInfo As StationInfo, ByVal NewStnStatus As StationStatus)
    ' A Nothing status is ignored, leaving the stored status unchanged.
    If Not NewStnStatus Is Nothing Then
      Dim StnStsEvnt As StationStatusEvent
      ' Built from the stored status before the Copy below overwrites it; doing the Copy first
      ' would compare the new status with itself, so no change would be seen.
      StnStsEvnt = New StationStatusEvent(StnInfo.StnMaster, StnInfo.StnStatus, NewStnStatus)
      'Update StnStatus with latest copy
      Call StnInfo.StnStatus.Copy(NewStnStatus)

      If StnStsEvnt.IsUpdated Then
        Call OnStationStatusEvent(StnStsEvnt)
      End If
    End If
  End Sub


  Private Sub OnClientStatusUpdated(ByVal StnCfg As StationMaster, ByVal StnNewStatus As StationStatus)
    Dim StnInfo As StationInfo

    ' The incoming StationMaster replaces the stored one when the station is found, so later
    ' lookups and reloads work on that object.
    StnInfo = LookupStationByIPAddress(StnCfg.ClientAddress)
    If Not StnInfo Is Nothing Then
      StnInfo.StnMaster = StnCfg
      Call StnInfo.LogMessage("Station, {0}")

      OnStationStatusUpdate(StnInfo, StnNewStatus)
    Else
      ' An address not in the list triggers a database reload; this status update itself is not
      ' replayed afterwards.
      mUpdateStationList.Set()
    End If
  End Sub

  Private Sub OnClientTransactionReceived(ByVal StnCfg As StationMaster, ByVal TranData As String)
    Dim StnInfo As StationInfo

    StnInfo = LookupStationByIPAddress(StnCfg.ClientAddress)
    If Not StnInfo Is Nothing Then
      ' Logged before StnMaster is replaced with the incoming configuration.
      Call StnInfo.LogMessage(TranData)

      StnInfo.StnMaster = StnCfg
    Else
      ' Unknown sender: ask the worker to reload the station list instead of creating an entry
      ' here.
      mUpdateStationList.Set()
    End If
  End Sub


  'This event handler gets called when the agents determine that the connection has been gained or lost.
  Private Sub OnClientConnectionChanged(ByVal StnCfg As StationMaster, ByVal bConnected As Boolean)
    Dim StnInfo As StationInfo

    StnInfo = LookupStationByIPAddress(StnCfg.ClientAddress)
    If Not StnInfo Is Nothing Then
      StnInfo.StnMaster = StnCfg

      ' Sets IsOnLine directly and raises StationConnectionStatusChanged on every call, even if
      ' the state did not change, unlike the status path, which compares old and new through
      ' StationStatusEvent.
      If bConnected Then
        Call StnInfo.SetConnected()
        StnInfo.StnStatus.IsOnLine = True

        RaiseEvent StationConnectionStatusChanged(StnInfo)
      Else
        Call StnInfo.SetDisconnected()
        StnInfo.StnStatus.IsOnLine = False

        RaiseEvent StationConnectionStatusChanged(StnInfo)
      End If
    Else
      mUpdateStationList.Set()
    End If
  End Sub


  Private Sub OnCheckForIdleStationsTimerElapsed(ByVal sender As Object, ByVal e As ElapsedEventArgs)
    ' Only signals the worker loop; the check itself runs on the worker thread under the list
    ' lock.
    mCheckForIdleStationsEvent.Set()
  End Sub
End Class
End Namespace
