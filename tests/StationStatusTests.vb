Imports RenleTro.GalaxyTrack.IxreLia.Core
Imports Xunit

''' <summary>
''' The rule StationManager rests on to tell a station's status change from a reload of the same status.
''' </summary>
Public Class StationStatusTests
    <Fact>
    Public Sub StatusEventReportsEachChangedFlagAndNoUpdateForTheSameFlags()
        Dim OldStatus As New StationStatus(TimeSpan.FromHours(1), True, False, True)
        Dim Changed As New StationStatusEvent(New StationMaster, OldStatus, New StationStatus(TimeSpan.FromHours(2), True, True, False))
        Assert.True(Changed.IsUpdated)
        Assert.False(Changed.IsEnabledChanged)
        Assert.True(Changed.IsRunningChanged)
        Assert.True(Changed.ReaderOnLineChanged)
        Assert.False(Changed.IsOnLineChanged)

        ' A new up time alone is no update.
        Assert.False(New StationStatusEvent(New StationMaster, OldStatus, New StationStatus(TimeSpan.FromHours(3), True, False, True)).IsUpdated)
        ' A station's first report brings it on line.
        Assert.True(New StationStatusEvent(New StationMaster, New StationStatus, OldStatus).IsOnLineChanged)
    End Sub
End Class
