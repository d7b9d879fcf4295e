Imports GalaxyTrack_Server
Imports RenleTro.GalaxyTrack.IxreLia.Core
Imports Xunit
Imports ErrorCode = RenleTro.GalaxyTrack.IxreLia.Core.GalaxyTrackData.ErrorCode

''' <summary>
''' The reader stations' calls, through a WCF client on this machine (so as the station at 127.0.0.1).
''' </summary>
<Collection("Service")>
Public Class StationCallTests
    ''' <summary>
    ''' The client calls from this machine, and the service finds the calling station by matching
    ''' the caller's address to StationMaster.ReaderId. Changing ReaderId in
    ''' AnUnknownCallerAndADownDatabaseGetTheirErrors makes the same call unknown.
    ''' </summary>
    Private ReadOnly Client As IGalaxyTrackData = ServiceFixture.StationClient()

    ''' <summary>
    ''' The parameter exists only so that xUnit hands over the shared "Service" fixture.
    ''' </summary>
    Public Sub New(Service As ServiceFixture)
    End Sub

    <Fact>
    Public Sub LogOnAndLogOffAnswerWithTheStationAndSetItOnlineThenOffline()
        Dim Reply As StationReply = Client.StationLogOn()
        Assert.Equal(ErrorCode.SUCCESS, Reply.ErrCode)
        Assert.Equal({ServiceFixture.Station, "dock1@example.com", "127.0.0.1", "LIC-Dock 1"}, {Reply.Name, Reply.Description, Reply.StationAlias, Reply.License})
        ' StationID is the StationId column of the station's row, compared as a string.
        Assert.Equal(CStr(StandIn.Scalar("GalaxyTrack", "SELECT StationId FROM StationMaster WHERE StationName = @p0", ServiceFixture.Station)), Reply.StationID)
        Assert.True(ServiceFixture.Info(ServiceFixture.Station).StnStatus.IsOnLine)

        Assert.Equal(ErrorCode.SUCCESS, Client.StationLogOff().ErrCode)
        Assert.False(ServiceFixture.Info(ServiceFixture.Station).StnStatus.IsOnLine)
    End Sub

    <Fact>
    Public Sub AnUnknownCallerAndADownDatabaseGetTheirErrors()
        StandIn.Scalar("GalaxyTrack", "UPDATE StationMaster SET ReaderId = @p0 WHERE StationName = @p1", "127.0.0.9", ServiceFixture.Station)
        Try
            Dim Unknown As StationReply = Client.StationLogOn()
            Assert.Equal(ErrorCode.TAG_ID_NOT_FOUND_IN_DATABASE, Unknown.ErrCode)
            Assert.Contains("127.0.0.1", Unknown.ErrMsg)
        Finally
            ' ReaderId is restored in Finally even if an assertion fails, since the other tests in
            ' the collection depend on it.
            StandIn.Scalar("GalaxyTrack", "UPDATE StationMaster SET ReaderId = @p0 WHERE StationName = @p1", "127.0.0.1", ServiceFixture.Station)
        End Try
        ' With the primary down, log-on answers GALAXY_DB_CONNECTION_FAILED rather than the
        ' unknown-station error.
        Using StandIn.Down(Primary:=True)
            Assert.Equal(ErrorCode.GALAXY_DB_CONNECTION_FAILED, Client.StationLogOn().ErrCode)
        End Using
    End Sub

    <Fact>
    Public Sub SetStationStatusBecomesTheStationsStatus()
        Dim Running As Boolean = Not ServiceFixture.Info(ServiceFixture.Station).StnStatus.IsRunning
        ' The four arguments become UpTime, IsEnabled, IsRunning and ReaderIsOnLine in that order.
        ' Forty-two minutes prints as "00:42:00" through TimeSpan.ToString.
        Assert.Equal(ErrorCode.SUCCESS, Client.SetStationStatus(TimeSpan.FromMinutes(42), True, Running, False).ErrCode)
        Dim Status As StationStatus = ServiceFixture.Info(ServiceFixture.Station).StnStatus
        Assert.Equal({"00:42:00", "True", Running.ToString(), "False"}, {Status.UpTime.ToString(), Status.IsEnabled.ToString(), Status.IsRunning.ToString(), Status.ReaderIsOnLine.ToString()})
    End Sub

    <Fact>
    Public Sub LogTagObservationWritesARowOrAnswersFailed()
        ' The GUID-based serial makes the row count below match only this call.
        Dim Serial As String = "DEV-" & Guid.NewGuid().ToString("N")
        Dim TagObs As New TagObservation With {.Timestamp = Date.Now, .UserEpc96 = "3034F4D1C8000000000004D2", .UserId = New Byte() {1, 2, 3, 4},
                                               .StationName = ServiceFixture.Station, .ReaderId = 5, .Antenna = 2, .Power = 30, .Code1 = "True", .DeviceSerialNumber = Serial}
        Assert.Equal(ErrorCode.LOG_TAG_OBSERVATION_SUCCESS, Client.LogTagObservation(TagObs).ErrCode)
        ' UserEpc96 is stored in the form S_EPC96() returns. Code1 "True" arrives as IsIdAuthentic
        ' 1, and ReaderId and Power keep the values sent.
        Assert.Equal(1, StandIn.Count("GalaxyTrack", "SELECT COUNT(*) FROM TagObservationLog WHERE DeviceSerialNumber = @p0 AND UserEpc96 = @p1 AND UserId = @p2 AND IsIdAuthentic = @p3 AND ReaderId = @p4 AND Power = @p5",
                                      Serial, TagObs.S_EPC96(), TagObs.UserId, 1, 5, 30))

        ' The procedure has no default for the device's serial number.
        TagObs.DeviceSerialNumber = Nothing
        ' The failed call answers LOG_TAG_OBSERVATION_FAILED. Counting by UserId still finds one
        ' row, so nothing was written for it.
        Assert.Equal(ErrorCode.LOG_TAG_OBSERVATION_FAILED, Client.LogTagObservation(TagObs).ErrCode)
        Assert.Equal(1, StandIn.Count("GalaxyTrack", "SELECT COUNT(*) FROM TagObservationLog WHERE UserId = @p0", TagObs.UserId))
    End Sub

    <Fact>
    Public Sub LookupEPCTagBySerialNumberFindsKnownTagsOnly()
        ' The lookup reads the EpcTag row by SerialNumber. A serial with no row answers
        ' TAG_ID_NOT_FOUND_IN_DATABASE with a fixed message.
        StandIn.Scalar("GalaxyTrack", "INSERT INTO EpcTag (SerialNumber, Epc) VALUES (@p0, @p1)", "SN-100", "3034F4D1C800000000000064")
        Dim Found As TagLookupReply = Client.LookupEPCTagBySerialNumber("SN-100")
        Assert.Equal(ErrorCode.SUCCESS, Found.ErrCode)
        Assert.Equal("3034F4D1C800000000000064", Found.EPC)

        Dim Missing As TagLookupReply = Client.LookupEPCTagBySerialNumber("SN-404")
        Assert.Equal(ErrorCode.TAG_ID_NOT_FOUND_IN_DATABASE, Missing.ErrCode)
        Assert.Equal("Tag not found in database", Missing.ErrMsg)
    End Sub

    <Fact>
    Public Sub InventoryObservationsAreSavedInTheFallbackDatabase()
        ' Item leaves InventoryId empty. A single observation needs it set by hand, while
        ' LogInventory stamps its first argument on every item in the list.
        Dim Item = Function(Serial As String) New InventoryObservation With {.SerialNumber = Serial, .ModelNumber = "M-7", .Quantity = 3, .Location = "Aisle 4", .ScanTimestamp = Date.Now}
        Dim Single1 As InventoryObservation = Item("S-1")
        Single1.InventoryId = "INV-1"
        Assert.Equal(ErrorCode.LOG_INVENTORY_SUCCESS, Client.LogInventoryObservation(Single1).ErrCode)
        ' Inventory rows are counted in a separate database, not in GalaxyTrack.
        Assert.Equal(1, StandIn.Count("Sage100DataWarehouse", "SELECT COUNT(*) FROM InventoryObservation WHERE InventoryId = @p0 AND SerialNumber = @p1 AND Quantity = @p2", "INV-1", "S-1", 3))

        Assert.Equal(ErrorCode.LOG_INVENTORY_SUCCESS, Client.LogInventory("INV-2", {Item("S-2"), Item("S-3")}).ErrCode)
        Assert.Equal(2, StandIn.Count("Sage100DataWarehouse", "SELECT COUNT(*) FROM InventoryObservation WHERE InventoryId = @p0 AND Location = @p1", "INV-2", "Aisle 4"))
        ' An empty list still succeeds, but with its own code,
        ' LOG_INVENTORY_SUCCESS_BUT_EMPTY_LIST.
        Assert.Equal(ErrorCode.LOG_INVENTORY_SUCCESS_BUT_EMPTY_LIST, Client.LogInventory("INV-3", {}).ErrCode)
        ' Only the non-primary database is down here, and that alone makes LogInventory answer
        ' LOG_INVENTORY_FAILED.
        Using StandIn.Down(Primary:=False)
            Assert.Equal(ErrorCode.LOG_INVENTORY_FAILED, Client.LogInventory("INV-4", {Item("S-4")}).ErrCode)
        End Using
    End Sub
End Class
