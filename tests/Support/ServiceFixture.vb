Imports System.Collections.Concurrent
Imports System.IO
Imports System.ServiceModel
Imports GalaxyTrack_Server
Imports RenleTro.GalaxyTrack.IxreLia.Core
Imports RenleTro.GalaxyTrack.MasterSpas.Core
Imports Xunit

''' <summary>
''' The service, started once as the service host starts it (OnStart, with the endpoints of
''' App.config) on the stand-in's databases, with two stations: the one this machine calls as
''' (127.0.0.1) and another one. Stopped (OnStop) after the last test.
''' </summary>
Public Class ServiceFixture
    Implements IDisposable
    Public Const Station As String = "Dock 1"
    Public Const OtherStation As String = "Dock 2"
    Public ReadOnly EventLogDirectory As String = Path.Combine(Path.GetTempPath(), "galaxytrack-eventlog-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Service As TestService

    Public Sub New()
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & EventLogDirectory)
        StandIn.PointAt(StandIn.Server.Port)
        AddStations()
        Service = New TestService()
        Service.Begin()
        WaitFor(Function() Info(OtherStation) IsNot Nothing)
    End Sub

    Public Shared Sub AddStations()
        For Each Row As String() In {New String() {Station, "127.0.0.1"}, New String() {OtherStation, "127.0.0.2"}}
            StandIn.Scalar("GalaxyTrack", "INSERT INTO StationMaster (StationName, StationEmail, MasterName, ReaderId, License) VALUES (@p0, @p1, @p2, @p3, @p4)",
                           Row(0), Row(0).Replace(" ", "").ToLower() & "@example.com", "East", Row(1), "LIC-" & Row(0))
        Next
    End Sub

    ''' <summary>
    ''' The station as the running service follows it.
    ''' </summary>
    Public Shared Function Info(Name As String) As StationInfo
        Return SystemManager.GetInstance().GetAllStations().FirstOrDefault(Function(S) S.StnMaster.Name = Name)
    End Function

    Public Shared Function StationClient() As IGalaxyTrackData
        Return New ChannelFactory(Of IGalaxyTrackData)(New BasicHttpBinding(), "http://127.0.0.1:8524/GalaxyTrackData").CreateChannel()
    End Function

    ''' <summary>
    ''' A monitoring client, opened on a thread of its own: under Mono, opening a net.tcp channel
    ''' leaves an ambient transaction on the thread, which SqlClient would then enlist in.
    ''' </summary>
    Public Shared Function MonitorClient(Callbacks As CallbackRecorder) As IGalaxyTrackHostService
        Return Task.Factory.StartNew(
            Function()
                Dim Channel As IGalaxyTrackHostService = New DuplexChannelFactory(Of IGalaxyTrackHostService)(New InstanceContext(Callbacks), New NetTcpBinding(SecurityMode.None),
                                                                    "net.tcp://127.0.0.1:8523/GalaxyTrackHostService").CreateChannel()
                CType(Channel, ICommunicationObject).Open()
                Return Channel
            End Function, TaskCreationOptions.LongRunning).Result
    End Function

    ''' <summary>
    ''' Waits up to 15 seconds for the condition.
    ''' </summary>
    Public Shared Sub WaitFor(Condition As Func(Of Boolean))
        Dim Deadline As Date = Date.Now.AddSeconds(15)
        While Not Condition() AndAlso Date.Now < Deadline
            Threading.Thread.Sleep(50)
        End While
        Assert.True(Condition())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Service.Finish()
    End Sub
End Class

''' <summary>
''' SvcMain, started and stopped as the service host does it, OnStart on a thread of its own (as
''' with the monitoring clients, opening the net.tcp host leaves an ambient transaction behind).
''' </summary>
Public Class TestService
    Inherits SvcMain

    Public Sub Begin()
        Task.Factory.StartNew(Sub() OnStart(New String() {}), TaskCreationOptions.LongRunning).Wait()
    End Sub

    Public Sub Finish()
        OnStop()
    End Sub
End Class

<CollectionDefinition("Service")>
Public Class ServiceCollection
    Implements ICollectionFixture(Of ServiceFixture)
End Class

''' <summary>
''' A monitoring client's callbacks, by name, as they arrive.
''' </summary>
<CallbackBehavior(ConcurrencyMode:=ConcurrencyMode.Multiple, UseSynchronizationContext:=False)>
Public Class CallbackRecorder
    Implements IGalaxyTrackHostServiceCallback
    Public ReadOnly Received As New ConcurrentQueue(Of KeyValuePair(Of String, Object))

    ''' <summary>
    ''' Waits for a callback of that name whose argument meets the condition.
    ''' </summary>
    Public Sub WaitFor(Of T)(Name As String, Condition As Func(Of T, Boolean))
        ServiceFixture.WaitFor(Function() Received.Any(Function(C) C.Key = Name AndAlso Condition(CType(C.Value, T))))
    End Sub

    Public Sub onStationStatusChanged(StnInfo As StationInfo) Implements IGalaxyTrackHostServiceCallback.onStationStatusChanged
        Received.Enqueue(New KeyValuePair(Of String, Object)("onStationStatusChanged", StnInfo))
    End Sub

    Public Sub onStationConnected(StnInfo As StationInfo) Implements IGalaxyTrackHostServiceCallback.onStationConnected
        Received.Enqueue(New KeyValuePair(Of String, Object)("onStationConnected", StnInfo))
    End Sub

    Public Sub onStationAdded(StnInfo As StationInfo) Implements IGalaxyTrackHostServiceCallback.onStationAdded
        Received.Enqueue(New KeyValuePair(Of String, Object)("onStationAdded", StnInfo))
    End Sub

    Public Sub onStationConnectionStatusChanged(StnInfo As StationInfo) Implements IGalaxyTrackHostServiceCallback.onStationConnectionStatusChanged
        Received.Enqueue(New KeyValuePair(Of String, Object)("onStationConnectionStatusChanged", StnInfo))
    End Sub

    Public Sub onStationUpdated(StnInfo As StationInfo) Implements IGalaxyTrackHostServiceCallback.onStationUpdated
        Received.Enqueue(New KeyValuePair(Of String, Object)("onStationUpdated", StnInfo))
    End Sub

    Public Sub onDatabaseEvent(DbStatus As DatabaseStatus) Implements IGalaxyTrackHostServiceCallback.onDatabaseEvent
        Received.Enqueue(New KeyValuePair(Of String, Object)("onDatabaseEvent", DbStatus))
    End Sub
End Class
