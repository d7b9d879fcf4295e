Imports System.IO
Imports GalaxyTrack_Server
Imports Xunit

<Collection("Service")>
Public Class ServiceStartTests
    ''' <summary>
    ''' The fixture is kept for its EventLogDirectory, which is read below.
    ''' </summary>
    Private ReadOnly Service As ServiceFixture

    Public Sub New(Service As ServiceFixture)
        Me.Service = Service
    End Sub

    <Fact>
    Public Sub OnStartOpensBothHostsLoadsTheStationsAndLogsTheStart()
        ' The version comes from the assembly that holds App. Both clients answering with it shows
        ' that both hosts are open.
        Dim Version As String = GetType(App).Assembly.GetName().Version.ToString()
        Assert.Equal(Version, ServiceFixture.StationClient().GetVersion())
        Dim Monitor = ServiceFixture.MonitorClient(New CallbackRecorder)
        Assert.Equal(Version, Monitor.GetVersion())
        Assert.Contains(Monitor.GetAllStations(), Function(S) S.StnMaster.Name = ServiceFixture.OtherStation AndAlso S.StnMaster.StationAlias = "127.0.0.2")
        ' Any file in the GalaxyTrack subfolder of the event log directory may hold the start
        ' message.
        Assert.Contains(Directory.GetFiles(Path.Combine(Service.EventLogDirectory, "GalaxyTrack")), Function(F) File.ReadAllText(F).Contains("Service has been started."))
    End Sub
End Class
