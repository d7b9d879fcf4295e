Imports System.ServiceModel
Imports GalaxyTrack_Server
Imports RenleTro.Threading
Imports RenleTro.GalaxyTrack.IxreLia.Core
Imports RenleTro.GalaxyTrack.MasterSpas.Core
Imports Xunit

''' <summary>
''' The monitoring clients' calls and callbacks, through duplex clients on this machine.
''' </summary>
<Collection("Service")>
Public Class MonitorTests
    ''' <summary>
    ''' Callbacks is the duplex callback target for Monitor. It collects each callback as a
    ''' name/argument pair in Received, and WaitFor takes a callback name and a predicate on its
    ''' argument.
    ''' </summary>
    Private ReadOnly Callbacks As New CallbackRecorder
    ''' <summary>
    ''' Field initializers run for each test instance, so every test opens fresh monitor and station
    ''' clients.
    ''' </summary>
    Private ReadOnly Monitor As IGalaxyTrackHostService = ServiceFixture.MonitorClient(Callbacks)
    Private ReadOnly Station As IGalaxyTrackData = ServiceFixture.StationClient()

    ''' <summary>
    ''' Taking ServiceFixture as a parameter lets xUnit supply the single fixture shared by the
    ''' "Service" collection. Registering is needed before any station callbacks reach Callbacks.
    ''' </summary>
    Public Sub New(Service As ServiceFixture)
        Monitor.RegisterForStationStatus()
    End Sub

    <Fact>
    Public Sub GetAllStationsAndGetDatabaseStatusTellTheCurrentState()
        ' A saved inventory observation opens both databases.
        Station.LogInventoryObservation(New InventoryObservation With {.InventoryId = "INV-5", .SerialNumber = "S-5", .ModelNumber = "M-5", .Location = "Aisle 5", .ScanTimestamp = Date.Now})
        ' Logging on marks the fixture's station online, which GetAllStations then reports.
        Station.StationLogOn()
        Dim Stations As List(Of StationInfo) = Monitor.GetAllStations()
        Assert.True(Stations.Single(Function(S) S.StnMaster.Name = ServiceFixture.Station).StnStatus.IsOnLine)
        Assert.Equal("dock2@example.com", Stations.Single(Function(S) S.StnMaster.Name = ServiceFixture.OtherStation).StnMaster.Description)

        Dim Databases As List(Of DatabaseStatus) = Monitor.GetDatabaseStatus()
        ' GalaxyTrack comes first and IxreLia second; later tests rely on index 0 being
        ' GalaxyTrack.
        Assert.Equal({"GalaxyTrack", "IxreLia"}, Databases.Select(Function(D) D.Name))
        Assert.True(Databases.All(Function(D) D.IsConnected AndAlso D.IsEnabled))
    End Sub

    <Fact>
    Public Sub UpdateStationListAddsUpdatesAndRemovesStations()
        ' These SQL changes stay unseen by the service until UpdateStationList: Dock 3 is new and
        ' the other station's email has changed.
        StandIn.Scalar("GalaxyTrack", "INSERT INTO StationMaster (StationName, StationEmail, ReaderId) VALUES (@p0, @p1, @p2)", "Dock 3", "dock3@example.com", "127.0.0.3")
        StandIn.Scalar("GalaxyTrack", "UPDATE StationMaster SET StationEmail = @p0 WHERE StationName = @p1", "dock-two@example.com", ServiceFixture.OtherStation)
        Assert.True(Monitor.UpdateStationList())
        Callbacks.WaitFor(Of StationInfo)("onStationAdded", Function(S) S.StnMaster.Name = "Dock 3")
        Callbacks.WaitFor(Of StationInfo)("onStationUpdated", Function(S) S.StnMaster.Description = "dock-two@example.com")
        ' The fixture's own station did not change, so it must not get onStationUpdated. Only
        ' stations that actually changed are reported.
        Assert.DoesNotContain(Callbacks.Received, Function(C) C.Key = "onStationUpdated" AndAlso CType(C.Value, StationInfo).StnMaster.Name = ServiceFixture.Station)

        ' Removal is checked by polling GetAllStations rather than through a callback.
        StandIn.Scalar("GalaxyTrack", "DELETE FROM StationMaster WHERE StationName = @p0", "Dock 3")
        Monitor.UpdateStationList()
        ServiceFixture.WaitFor(Function() Not Monitor.GetAllStations().Any(Function(S) S.StnMaster.Name = "Dock 3"))
    End Sub

    <Fact>
    Public Sub StationsAddedAfterTheStationManagerStartedWithNoneComeWithUpdateStationList()
        ' The station manager stopped and started again as the system manager does it, with a second
        ' to read an empty table before the stations come back.
        ThreadManager.Export(StationManager.GetInstance(), True)
        StandIn.Scalar("GalaxyTrack", "DELETE FROM StationMaster")
        ThreadManager.Import(StationManager.GetInstance())
        Threading.Thread.Sleep(1000)
        ' The manager has already loaded an empty table. The restored stations must therefore
        ' arrive through UpdateStationList, which onStationAdded confirms.
        ServiceFixture.AddStations()
        Monitor.UpdateStationList()
        Callbacks.WaitFor(Of StationInfo)("onStationAdded", Function(S) S.StnMaster.Name = ServiceFixture.OtherStation)
        ' Logging on afterwards shows that the reloaded station is usable again.
        Station.StationLogOn()
        ServiceFixture.WaitFor(Function() ServiceFixture.Info(ServiceFixture.Station).StnStatus.IsOnLine)
    End Sub

    <Fact>
    Public Sub ConnectionAndStatusChangesReachTheMonitorsThatStillListen()
        ' This second monitor registers and is then aborted, so its channel is dead before any
        ' notification is sent. The waits below show that the live monitor still receives each
        ' event.
        Dim Failed As New CallbackRecorder
        Dim FailedMonitor As IGalaxyTrackHostService = ServiceFixture.MonitorClient(Failed)
        FailedMonitor.RegisterForStationStatus()
        CType(FailedMonitor, ICommunicationObject).Abort()

        ' Logging off first makes the following log-on a fresh connection, which raises
        ' onStationConnected.
        Station.StationLogOff()
        Station.StationLogOn()
        Callbacks.WaitFor(Of StationInfo)("onStationConnected", Function(S) S.StnMaster.Name = ServiceFixture.Station)
        Callbacks.WaitFor(Of StationInfo)("onStationConnectionStatusChanged", Function(S) S.StnMaster.Name = ServiceFixture.Station AndAlso S.StnStatus.IsOnLine)

        ' Running is the opposite of the current value, so the callback can only match once the
        ' status has really changed.
        Dim Running As Boolean = Not ServiceFixture.Info(ServiceFixture.Station).StnStatus.IsRunning
        Station.SetStationStatus(TimeSpan.FromMinutes(5), True, Running, True)
        Callbacks.WaitFor(Of StationInfo)("onStationStatusChanged", Function(S) S.StnMaster.Name = ServiceFixture.Station AndAlso S.StnStatus.IsRunning = Running)

        ' A minute without a transaction: the idle check takes the station off line.
        ServiceFixture.Info(ServiceFixture.Station).LastTxTime = Date.Now.AddMinutes(-2)
        ' LastTxTime set two minutes back is past the one-minute idle limit. The idle check runs
        ' on the service's own schedule, so this waits for the callback instead of calling
        ' anything.
        Callbacks.WaitFor(Of StationInfo)("onStationConnectionStatusChanged", Function(S) S.StnMaster.Name = ServiceFixture.Station AndAlso Not S.StnStatus.IsOnLine)
    End Sub

    <Fact>
    Public Sub DatabaseEventsFollowTheNextCallThatOpensTheDatabase()
        ' The database status changes only when a call tries to open the database. LogOn is that
        ' call, both while the primary is down and again after it comes back.
        Using StandIn.Down(Primary:=True)
            Station.StationLogOn()
            Callbacks.WaitFor(Of DatabaseStatus)("onDatabaseEvent", Function(D) D.Name = "GalaxyTrack" AndAlso Not D.IsConnected)
            ' Index 0 is the GalaxyTrack entry, following the order checked in
            ' GetAllStationsAndGetDatabaseStatusTellTheCurrentState.
            Assert.False(Monitor.GetDatabaseStatus()(0).IsConnected)
        End Using
        Station.StationLogOn()
        Callbacks.WaitFor(Of DatabaseStatus)("onDatabaseEvent", Function(D) D.Name = "GalaxyTrack" AndAlso D.IsConnected)
        Assert.True(Monitor.GetDatabaseStatus()(0).IsConnected)
    End Sub
End Class
