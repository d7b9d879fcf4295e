Imports System.Reflection
Imports GalaxyTrack_Server
Imports Xunit

Public Class PurgeTests
    ''' <summary>
    ''' The given purge command, run by PurgeTable on the stand-in in batches of two.
    ''' </summary>
    <Fact>
    Public Sub PurgeTableDeletesTheOldRowsInBatchesAndKeepsTheNewerOnes()
        StandIn.PointAt(StandIn.Server.Port)
        ' Five rows fall on 1 to 5 January and one on 1 February. With the 15 January cutoff and
        ' batches of two, the five old rows go in batches of 2, 2 and 1, and only the February row
        ' stays.
        For Each Day As Date In {New Date(2001, 1, 1), New Date(2001, 1, 2), New Date(2001, 1, 3), New Date(2001, 1, 4), New Date(2001, 1, 5), New Date(2001, 2, 1)}
            StandIn.Scalar("GalaxyTrack", "INSERT INTO EventLog (Timestamp, LogLevel, LogMessage) VALUES (@p0, @p1, @p2)", Day, "Info", "purge test")
        Next
        ' The command is read by reflection from the private shared field POST_ELT_CMD, so the
        ' test runs the same SQL that DatabasePurgeManager holds.
        Dim Command As String = CStr(GetType(DatabasePurgeManager).GetField("POST_ELT_CMD", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing))

        Assert.True(DatabasePurgeManager.PurgeTable(DBManager.Instance.GetConnection(), Command, 2, New Date(2001, 1, 15)))
        Assert.Equal(0, StandIn.Count("GalaxyTrack", "SELECT COUNT(*) FROM EventLog WHERE Timestamp < @p0", New Date(2001, 1, 15)))
        Assert.Equal(1, StandIn.Count("GalaxyTrack", "SELECT COUNT(*) FROM EventLog WHERE LogMessage = @p0", "purge test"))
    End Sub
End Class
