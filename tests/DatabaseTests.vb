Imports System.IO
Imports GalaxyTrack_Server
Imports RenleTro.GalaxyTrack.IxreLia.Core
Imports Xunit

''' <summary>
''' DBManager's calls against the primary database on the SQL Server stand-in.
''' </summary>
Public Class DatabaseTests
    ''' <summary>
    ''' DBManager.Instance is a shared instance, so every test here works on the same database
    ''' state. That is why the tests use unique names, GUIDs or very old timestamps, and count
    ''' relative to a starting value.
    ''' </summary>
    Private ReadOnly Db As DBManager

    ''' <summary>
    ''' xUnit builds a new instance of this class for each test, so this runs before every test. The
    ''' StandIn.PointAt call comes before DBManager.Instance is first read here.
    ''' </summary>
    Public Sub New()
        StandIn.PointAt(StandIn.Server.Port)
        Db = DBManager.Instance
    End Sub

    <Fact>
    Public Sub StationsInsertedThroughSqlClientComeBackFromGetStationList()
        ' The rows go in through plain SQL, not through DBManager, so GetStationList is checked
        ' against the raw columns. StationName becomes Name, StationEmail becomes Description,
        ' MasterName stays MasterName and ReaderId becomes StationAlias.
        For Each Number As String In {"1", "2"}
            StandIn.Scalar("GalaxyTrack", "INSERT INTO StationMaster (StationName, StationEmail, MasterName, ReaderId) VALUES (@p0, @p1, @p2, @p3)",
                           "Gate " & Number, "gate" & Number & "@example.com", "North", "10.1.0." & Number)
        Next
        ' Single requires exactly one row named "Gate 2", so the lookup fails if that name is
        ' present more than once.
        Dim Gate2 As StationMaster = Db.GetStationList().Single(Function(S) S.Name = "Gate 2")
        Assert.Equal("gate2@example.com", Gate2.Description)
        Assert.Equal("North", Gate2.MasterName)
        Assert.Equal("10.1.0.2", Gate2.StationAlias)
        Assert.Contains(Db.GetStationList(), Function(S) S.Name = "Gate 1")
    End Sub

    <Fact>
    Public Sub StationsAreAddedUpdatedAndDeleted()
        Dim Bay1 As New StationMaster With {.Name = "Bay 1", .Description = "bay1@example.com", .MasterName = "South", .StationAlias = "10.2.0.1"}
        Dim Bay2 As New StationMaster With {.Name = "Bay 2", .Description = "bay2@example.com", .MasterName = "South", .StationAlias = "10.2.0.2"}
        ' AddStation answers True for a new name. Adding Bay 2 a second time answers False even
        ' with a different second argument (3 instead of 2), so a repeat is refused by station,
        ' not by that number.
        Assert.True(Db.AddStation(Bay1, 1))
        Assert.True(Db.AddStation(Bay2, 2))
        Assert.False(Db.AddStation(Bay2, 3))

        Bay2.Description = "dock2@example.com"
        Assert.True(Db.UpdateStation(Bay2))
        ' Updating a name that has no row answers False rather than throwing.
        Assert.False(Db.UpdateStation(New StationMaster With {.Name = "No such bay"}))
        Assert.Equal("dock2@example.com", Db.GetStationList().Single(Function(S) S.Name = "Bay 2").Description)

        ' DeleteStation is True only when a row went away, so the second delete of "Bay 1" is
        ' False. Bay 2 is removed at the end, so neither bay is left behind.
        Assert.True(Db.DeleteStation("Bay 1"))
        Assert.False(Db.DeleteStation("Bay 1"))
        Assert.DoesNotContain(Db.GetStationList(), Function(S) S.Name = "Bay 1")
        Assert.True(Db.DeleteStation("Bay 2"))
    End Sub

    <Fact>
    Public Sub LogEventWritesARow()
        Dim Message As String = "Disk full " & Guid.NewGuid().ToString()
        ' Two identical calls both succeed and both rows are counted, so LogEvent does not merge
        ' repeats. The GUID in the message keeps rows from other runs out of the count.
        Assert.True(Db.LogEvent(Date.Now, "Error", Message))
        Assert.True(Db.LogEvent(Date.Now, "Error", Message))
        Assert.Equal(2, StandIn.Count("GalaxyTrack", "SELECT COUNT(*) FROM EventLog WHERE LogMessage = @p0 AND LogLevel = @p1", Message, "Error"))
    End Sub

    <Fact>
    Public Sub TagObservationsAreLoggedWithOrWithoutAParsedTagAndAFailureGoesToTheFailureFile()
        ' "T" plus 12 hex digits from a fresh GUID gives a 13-character TagID that is unique to
        ' this run. Every later query filters on it.
        Dim TagID As String = "T" & Guid.NewGuid().ToString("N").Substring(0, 12)
        Dim Parsed As New TagObservation With {.Timestamp = Date.Now, .TagID = TagID, .StationName = "Gate 1", .ReaderId = 3, .Antenna = 2, .Result = 1, .ErrorCode = 0, .Code1 = "A",
                                                .ParsedTag = New ParsedTag With {.TagType = 7, .SerialNumber = 123456789012, .SequenceNumber = 4, .Hash = 99}}
        Dim Plain As New TagObservation With {.Timestamp = Date.Now, .TagID = TagID, .StationName = "Gate 1", .ReaderId = 3, .Antenna = 1, .Result = 0}
        ' The parsed observation fills TagType, TagSerialNumber, TagSeqNum and TagHash. Its serial
        ' number 123456789012 is beyond the Int32 range, so it is read back through CLng as a
        ' 64-bit value.
        Assert.True(Db.InsertTagObservation(Parsed))
        Assert.True(Db.InsertTagObservation(Plain))
        Assert.Equal(123456789012L, CLng(StandIn.Scalar("GalaxyTrack", "SELECT TagSerialNumber FROM TagObservationLog WHERE TagID = @p0 AND TagType = @p1 AND TagSeqNum = @p2 AND TagHash = @p3", TagID, 7, 4, 99)))
        ' Without a ParsedTag the TagType column stays NULL. Antenna 1 separates this row from the
        ' parsed one on antenna 2.
        Assert.Equal(1, StandIn.Count("GalaxyTrack", "SELECT COUNT(*) FROM TagObservationLog WHERE TagID = @p0 AND TagType IS NULL AND Antenna = @p1", TagID, 1))

        ' While the Using block holds the primary down, the insert answers False instead of
        ' throwing.
        Using StandIn.Down(Primary:=True)
            Assert.False(Db.InsertTagObservation(Plain))
        End Using
        ' The failed statement is appended to Temp\SqlFailure_ plus the UTC date in yyyyMMdd form,
        ' with a .csv extension, under the application's base directory.
        Dim FailureFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Temp", "SqlFailure_" & Date.UtcNow.ToString("yyyyMMdd") & ".csv")
        Assert.Contains("INSERT INTO TagObservationLog", File.ReadAllText(FailureFile))
        Assert.Contains(TagID, File.ReadAllText(FailureFile))
    End Sub

    <Fact>
    Public Sub UnpostedObservationsAreCountedReadOldestFirstAndPosted()
        ' The count is taken first, so unposted rows left by other tests do not change the
        ' expected numbers.
        Dim Before As Integer = Db.GetUnPostedTagObservationCount()
        ' Day 2 is inserted before day 1, so the oldest-first order read back below comes from
        ' Timestamp, not from insert order.
        For Each Day As Integer In {2, 1}
            Assert.True(Db.InsertTagObservation(New TagObservation With {.Timestamp = New Date(1990, 1, Day), .TagID = "Old" & Day, .StationName = "Gate 2", .Result = Day}))
        Next
        Assert.Equal(Before + 2, Db.GetUnPostedTagObservationCount())

        Dim Unposted As List(Of TagObservation) = Nothing
        ' The 1990 dates make these two rows the oldest unposted ones, so a request for two
        ' returns exactly Old1 and Old2.
        Assert.True(Db.GetUnpostedTagObservations(2, Unposted))
        Assert.Equal({"Old1", "Old2"}, Unposted.Select(Function(T) T.TagID))
        Assert.Equal(New Date(1990, 1, 1), Unposted(0).Timestamp)

        Dim NextObs As TagObservation = Nothing
        ' GetNextUnpostedTagObservation returns the oldest unposted row. Once
        ' UpdateTagObservationPostDate marks it posted, the next call moves on to Old2.
        Assert.True(Db.GetNextUnpostedTagObservation(NextObs))
        Assert.Equal("Old1", NextObs.TagID)
        Assert.True(Db.UpdateTagObservationPostDate(NextObs.RecordId))
        ' No row has RecordId -1, so the update answers False.
        Assert.False(Db.UpdateTagObservationPostDate(-1))
        Assert.True(Db.GetNextUnpostedTagObservation(NextObs))
        Assert.Equal("Old2", NextObs.TagID)
        Assert.True(Db.UpdateTagObservationPostDate(NextObs.RecordId))
        ' Both rows are posted now, so the count is back to its starting value.
        Assert.Equal(Before, Db.GetUnPostedTagObservationCount())
    End Sub
End Class
