' Runs a singleton supervisor thread that starts the database purge and station managers, tracks
' both SQL connection states, and republishes their events to its own subscribers. The shared
' constructor builds the one instance. ThreadMain then calls InitManager, idles on the wakeup
' event, and finally calls ShutdownManager. InitManager attaches the connection-state handlers
' before testing the connections, and attaches the station handlers before importing the station
' manager and loading its list, so early notifications reach this class. Each database callback
' updates its stored DatabaseStatus and raises DatabaseConnectionStateChanged with that object.
Imports RenleTro
Imports RenleTro.Logger
Imports RenleTro.Utilities
Imports RenleTro.Threading
Imports RenleTro.GalaxyTrack.IxreLia.Core
Namespace GalaxyTrack_Server
Public Class SystemManager
  Inherits ThreadManager

#Region "Singleton Members"

  Protected Shared mSysMgr As SystemManager

  Protected Sub New()
    MyBase.New()
    ' Each status starts with the configured Enabled flag and an empty info string until the first
    ' connection callback calls SetState on it.
    mGalaxySqlStatus = New DatabaseStatus(Text.LocalizedText.SysMgr_Database.GALAXY, GlobalPreferences.GalaxySQL.Enabled, "")
    mMSPASqlStatus = New DatabaseStatus(Text.LocalizedText.SysMgr_Database.MS_PAS, GlobalPreferences.MSPASSql.Enabled, "")
  End Sub

  ''' <summary>
  ''' Runs once before any shared member is used, so GetInstance returns the instance created here.
  ''' </summary>
  Shared Sub New()
    mSysMgr = New SystemManager
    Import(GetType(SystemManager))
  End Sub

''' <summary>
''' Returns a reference to the sole instance of the system manager
''' </summary>
  Public Shared Function GetInstance() As SystemManager
    Return mSysMgr
  End Function

#End Region
#Region " Station Manager Interface "

  ''' <summary>
  ''' Requires InitManager to have run first, since mStnMgr is assigned only there.
  ''' </summary>
  Public Sub UpdateStationList()
    mStnMgr.UpdateStationList()
  End Sub

#End Region

#Region "Inheritted Abstracts "

  Public Overrides ReadOnly Property Name() As String
    Get
      Return Text.LocalizedText.SysMgr_Name.NAME
    End Get
  End Property

#End Region
#Region " Events Published "

  Public Delegate Sub DatabaseConnectionStateChangedDelegate(ByVal DBStatus As DatabaseStatus)

  Public Event StationAdded As StationManager.StationUpdateDelegate
  Public Event StationModified As StationManager.StationUpdateDelegate
  Public Event StationConnected As StationManager.StationUpdateDelegate
  Public Event StationRemoved As StationManager.StationUpdateDelegate
  Public Event StationConnectionStatusChanged As StationManager.StationConnectionStatusChangedDelegate
  Public Event StationStatusChanged As StationManager.StationStatusChangedDelegate
  Public Event DatabaseConnectionStateChanged As DatabaseConnectionStateChangedDelegate
#End Region
#Region " Thread Manager Stuff "

  Protected Overrides Sub ThreadMain()
    'SystemManager has no other work to do at the moment, so just wait until ThreadMgr tells us to quit
    InitManager()

    ' This is a single-slot array that holds only the wakeup event, so WaitAny returns only when
    ' that event is signalled.
    Dim [Handles](0) As System.Threading.WaitHandle
    [Handles](WakeupIndex) = WakeupEvent

    ' The zero-timeout WaitOne tests the event without blocking, and WaitAny blocks between checks
    ' so the loop does not spin while the manager has no work.
    Do Until WakeupEvent.WaitOne(0, False)
      System.Threading.WaitHandle.WaitAny([Handles])
    Loop

    ShutdownManager()

  End Sub

  Protected Sub InitManager()
    Log(LogLevel.Info, LocalizedText.SysMgr_InitManager.STARTING)

    '' We need a purge manager too
    mPurgeMgr = DatabasePurgeManager.GetInstance()
    Import(mPurgeMgr)

    ' Set up our event handlers for database can't connect
    AddHandler GalaxyTrackData.GalaxySqlConnectionStateChange, AddressOf GalaxySqlConnectionStateChangedCallback
    AddHandler GalaxyTrackData.MSPASqlConnectionStateChange, AddressOf MSPASconnectionStateChangedCallback


    ' Test both connections; a change of their state reaches the handlers above
    GalaxyTrackData.TestPrimarySqlConnection()

    GalaxyTrackData.TestSecondarySqlConnection()


    mStnMgr = StationManager.GetInstance()
    AddHandler mStnMgr.StationAdded, AddressOf mStnMgr_StationAdded
    AddHandler mStnMgr.StationModified, AddressOf mStnMgr_StationModified
    AddHandler mStnMgr.StationRemoved, AddressOf mStnMgr_StationRemoved
    AddHandler mStnMgr.StationConnectionStatusChanged, AddressOf mStnMgr_StationConnectionStatusChanged
    AddHandler mStnMgr.StationStatusChanged, AddressOf mStnMgr_StationStatusChanged

    '' We import this manager to the thread manager module to join the party as the other components start running
    Import(mStnMgr)
    ' This runs after the handlers above are attached, so any station events raised while the list
    ' loads reach this manager's forwarding handlers.
    mStnMgr.UpdateStationList()

  End Sub

  ''' <summary>
  ''' If InitManager has not yet assigned mStnMgr, callers get an empty list rather than Nothing.
  ''' </summary>
  Public Function GetAllStations() As System.Collections.Generic.List(Of StationInfo)
    If mStnMgr IsNot Nothing Then
      Return mStnMgr.GetStationList
    Else
      Return New List(Of StationInfo)
    End If
  End Function

  Public Function GetDatabaseStatus() As List(Of DatabaseStatus)
    ' Builds a new list on each call, with the Galaxy status first and the MS PAS status second.
    Return New List(Of DatabaseStatus)(New DatabaseStatus() {mGalaxySqlStatus, mMSPASqlStatus})
  End Function

  Protected Sub ShutdownManager()
    Log(LogLevel.Alert, LocalizedText.SysMgr_ShutdownManager.ENDING)

    ' Shutdown all our subcomponents
    Export(mStnMgr)
    Export(mPurgeMgr)
    Export(mStnMgr, True) 'force export of stations
  End Sub
#End Region

#Region " Station Manager Event Handlers "
  Public Sub mStnMgr_StationAdded(ByVal StnInfo As StationInfo)
    RaiseEvent StationAdded(StnInfo)
  End Sub

  Public Sub mStnMgr_StationModified(ByVal StnInfo As StationInfo)
    RaiseEvent StationModified(StnInfo)
  End Sub

  Public Sub mStnMgr_StationRemoved(ByVal StnInfo As StationInfo)
    RaiseEvent StationRemoved(StnInfo)
  End Sub

  Public Sub mStnMgr_StationConnectionStatusChanged(ByVal StnInfo As StationInfo)
    RaiseEvent StationConnectionStatusChanged(StnInfo)
    ' StationConnected is raised only after StationConnectionStatusChanged, and only when the new
    ' status is online. Going offline raises just the first event.
    If StnInfo.StnStatus.IsOnLine Then RaiseEvent StationConnected(StnInfo)
  End Sub

  Public Sub mStnMgr_StationStatusChanged(ByVal StnInfo As StationInfo)
    RaiseEvent StationStatusChanged(StnInfo)
  End Sub

#End Region
#Region " DatabaseCallbacks "

  Protected mGalaxySqlStatus As DatabaseStatus
  Protected mMSPASqlStatus As DatabaseStatus
  ''' <summary>
  ''' The stored status is updated before the event is raised, so handlers that read it see the new
  ''' state and info string.
  ''' </summary>
  Private Sub GalaxySqlConnectionStateChangedCallback(ByVal IsConnected As Boolean, ByVal InfoString As String)
    mGalaxySqlStatus.SetState(IsConnected, InfoString)
    RaiseEvent DatabaseConnectionStateChanged(mGalaxySqlStatus)
  End Sub

  Private Sub MSPASconnectionStateChangedCallback(ByVal IsConnected As Boolean, ByVal InfoString As String)

    mMSPASqlStatus.SetState(IsConnected, InfoString)
    RaiseEvent DatabaseConnectionStateChanged(mMSPASqlStatus)
  End Sub


#End Region
  ''' <summary>
  ''' Both managers stay Nothing until InitManager runs on the manager thread.
  ''' </summary>
  Protected mStnMgr As StationManager
  Protected mPurgeMgr As DatabasePurgeManager

End Class
End Namespace
