' Exposes a single-instance WCF duplex service that wraps one SystemManager. Request methods
' forward to that manager, and its station and database events are pushed to every client that
' registered a callback channel. The constructor subscribes all six handlers before starting the
' manager. One instance serves every client, so the callback list and the shared removal list are
' only touched under the lock on _Callbacks. Each notification pass drops the channels that failed
' during it.
Imports System.ServiceModel
Imports RenleTro
Imports RenleTro.GalaxyTrack.MasterSpas.Core

Namespace GalaxyTrack_Server
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single)> _
Public Class GalaxyTrackHostService
    Implements IGalaxyTrackHostService

    ''' <summary>
    ''' Holds the registered client channels. RegisterForStationStatus adds them, and they are
    ''' removed only when a notification to them fails. A client that registers twice is listed
    ''' twice and receives each event twice.
    ''' </summary>
    Private ReadOnly _Callbacks As IList(Of IGalaxyTrackHostServiceCallback) = New List(Of IGalaxyTrackHostServiceCallback)
    Private ReadOnly _ScanMgr As SystemManager
    ''' <summary>
    ''' This list is used by both notification methods, under the lock on _Callbacks. It is emptied
    ''' at the end of each pass.
    ''' </summary>
    Private toBeRemoved As List(Of IGalaxyTrackHostServiceCallback) _
                                = New List(Of IGalaxyTrackHostServiceCallback)

    ''' <summary>
    ''' Handlers are attached before Start, so events raised while the manager starts up still reach
    ''' this service.
    ''' </summary>
    Public Sub New(ScanMgr As SystemManager)
        _ScanMgr = ScanMgr
        AddHandler _ScanMgr.StationModified, AddressOf onStationUpdated
        AddHandler _ScanMgr.StationConnected, AddressOf onStationConnected
        AddHandler _ScanMgr.StationAdded, AddressOf onStationAdded
        AddHandler _ScanMgr.StationConnectionStatusChanged, AddressOf onStationConnectionStatusChanged
        AddHandler _ScanMgr.StationStatusChanged, AddressOf onStationStatusChanged
        AddHandler _ScanMgr.DatabaseConnectionStateChanged, AddressOf onDatabaseConnectionStateChanged
        _ScanMgr.Start()
    End Sub

    Public Function GetVersion() As String Implements IGalaxyTrackHostService.GetVersion
        Return My.Application.Info.Version.ToString()
    End Function

    Public Sub RegisterForStationStatus() Implements IGalaxyTrackHostService.RegisterForStationStatus
        ' This works only inside a WCF operation call, and it captures the calling client's own
        ' callback channel.
        Dim callbackChannel = OperationContext.Current.GetCallbackChannel(Of IGalaxyTrackHostServiceCallback)()
        If callbackChannel IsNot Nothing Then
            SyncLock _Callbacks
                _Callbacks.Add(callbackChannel)
            End SyncLock
        End If
    End Sub

    Public Function GetAllStations() As List(Of StationInfo) Implements IGalaxyTrackHostService.GetAllStations
        If _ScanMgr IsNot Nothing Then
            Return _ScanMgr.GetAllStations()
        End If
        Return Nothing
    End Function

    Public Function UpdateStationList() As Boolean Implements IGalaxyTrackHostService.UpdateStationList
        If _ScanMgr IsNot Nothing Then
            ' True means the request was passed to the manager, not that the station list changed.
            _ScanMgr.UpdateStationList()
            Return True
        End If
        Return False
    End Function

    Public Function GetDatabaseStatus() As List(Of DatabaseStatus) Implements IGalaxyTrackHostService.GetDatabaseStatus
        If _ScanMgr IsNot Nothing Then
            Return _ScanMgr.GetDatabaseStatus
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Maps the event code to one callback method: 0 status changed, 1 connected, 2 added, 3
    ''' connection status changed, 4 updated. A code outside 0 to 4 calls nothing for any client.
    ''' Because each client call runs while the lock is held, a slow client delays registrations and
    ''' the other notification pass.
    ''' </summary>
    Private Sub onCallbackReceiveStationUpdate(eventCode As Integer, stationInfo As StationInfo)
        'send a callback from the service to all clients
        SyncLock _Callbacks
            For Each stationInfoCallback In _Callbacks
                ' A failed channel drops a client: a CommunicationException, a TimeoutException (a client
                ' gone without closing), or under Mono an ObjectDisposedException. Any other exception
                ' stops the loop and reaches the event source.
                Try
                    Select Case eventCode
                        Case 0
                            stationInfoCallback.onStationStatusChanged(stationInfo)
                        Case 1
                            stationInfoCallback.onStationConnected(stationInfo)
                        Case 2
                            stationInfoCallback.onStationAdded(stationInfo)
                        Case 3
                            stationInfoCallback.onStationConnectionStatusChanged(stationInfo)
                        Case 4
                            stationInfoCallback.onStationUpdated(stationInfo)
                    End Select
                Catch ex As Exception When TypeOf ex Is CommunicationException OrElse TypeOf ex Is TimeoutException OrElse TypeOf ex Is ObjectDisposedException
                    Logger.Log(Logger.LogLevel.Error, String.Format(My.Resources.Exception_ServiceCommunication, ex.GetType.ToString, ex.Message))
                    ' Removal is deferred because changing _Callbacks inside its own For Each
                    ' would throw.
                    toBeRemoved.Add(stationInfoCallback)
                End Try
            Next

            ' toBeRemoved is cleared only after every queued channel has been removed. If a
            ' channel is listed twice and fails twice, it is queued twice, so both of its entries
            ' go.
            If (toBeRemoved.Count > 0) Then
                For Each stationInfoCallback In toBeRemoved
                    Try
                        _Callbacks.Remove(stationInfoCallback)
                    Catch ex As Exception
                    End Try
                Next
                toBeRemoved.Clear()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Follows the same pattern as onCallbackReceiveStationUpdate, but sends a DatabaseStatus to
    ''' onDatabaseEvent. Here the channel is queued before the error is logged.
    ''' </summary>
    Private Sub onDatabaseUpdate(ByVal dbStatus As DatabaseStatus)
        SyncLock _Callbacks
            For Each stationInfoCallback In _Callbacks
                Try
                    stationInfoCallback.onDatabaseEvent(dbStatus)
                Catch ex As Exception When TypeOf ex Is CommunicationException OrElse TypeOf ex Is TimeoutException OrElse TypeOf ex Is ObjectDisposedException
                    toBeRemoved.Add(stationInfoCallback)
                    Logger.Log(Logger.LogLevel.Error, String.Format(My.Resources.Exception_ServiceCommunication, ex.GetType.ToString, ex.Message))
                End Try
            Next

            If (toBeRemoved.Count > 0) Then
                For Each stationInfoCallback In toBeRemoved
                    Try
                        _Callbacks.Remove(stationInfoCallback)
                    Catch ex As Exception
                    End Try
                Next
                toBeRemoved.Clear()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Each station handler only supplies the code that onCallbackReceiveStationUpdate maps to the
    ''' matching client method. For example, StationModified gives code 4, which calls
    ''' onStationUpdated.
    ''' </summary>
    Private Sub onStationUpdated(stationInfo As StationInfo)
        onCallbackReceiveStationUpdate(4, stationInfo)
    End Sub

    Private Sub onStationConnected(stationInfo As StationInfo)
        onCallbackReceiveStationUpdate(1, stationInfo)
    End Sub

    Private Sub onStationAdded(stationInfo As StationInfo)
        onCallbackReceiveStationUpdate(2, stationInfo)
    End Sub

    Private Sub onStationConnectionStatusChanged(stationInfo As StationInfo)
        onCallbackReceiveStationUpdate(3, stationInfo)
    End Sub

    Private Sub onStationStatusChanged(stationInfo As StationInfo)
        onCallbackReceiveStationUpdate(0, stationInfo)
    End Sub

    ''' <summary>
    ''' Database state changes go through onDatabaseUpdate because they carry a DatabaseStatus
    ''' rather than a StationInfo.
    ''' </summary>
    Private Sub onDatabaseConnectionStateChanged(ByVal dbStatus As DatabaseStatus)
        onDatabaseUpdate(dbStatus)
    End Sub
End Class
End Namespace
