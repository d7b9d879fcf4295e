Imports System.Runtime.Serialization
Imports System.ServiceModel
Imports RenleTro.GalaxyTrack.IxreLia.Core

Namespace RenleTro.GalaxyTrack.MasterSpas.Core

    ''' <summary>
    ''' The service that monitoring clients call; RegisterForStationStatus signs a client up for
    ''' the callbacks.
    ''' </summary>
    <ServiceContract(CallbackContract:=GetType(IGalaxyTrackHostServiceCallback))>
    Public Interface IGalaxyTrackHostService
        <OperationContract()> Function GetVersion() As String
        <OperationContract()> Sub RegisterForStationStatus()
        <OperationContract()> Function GetAllStations() As List(Of StationInfo)
        <OperationContract()> Function UpdateStationList() As Boolean
        <OperationContract()> Function GetDatabaseStatus() As List(Of DatabaseStatus)
    End Interface

    Public Interface IGalaxyTrackHostServiceCallback
        <OperationContract(IsOneWay:=True)> Sub onStationStatusChanged(StnInfo As StationInfo)
        <OperationContract(IsOneWay:=True)> Sub onStationConnected(StnInfo As StationInfo)
        <OperationContract(IsOneWay:=True)> Sub onStationAdded(StnInfo As StationInfo)
        <OperationContract(IsOneWay:=True)> Sub onStationConnectionStatusChanged(StnInfo As StationInfo)
        <OperationContract(IsOneWay:=True)> Sub onStationUpdated(StnInfo As StationInfo)
        <OperationContract(IsOneWay:=True)> Sub onDatabaseEvent(DbStatus As DatabaseStatus)
    End Interface

    ''' <summary>
    ''' A station as the service follows it: its record, its status and its last transaction.
    ''' </summary>
    <DataContract()>
    Public Class StationInfo
        <DataMember()> Public Property StnMaster As StationMaster
        <DataMember()> Public Property StnStatus As StationStatus = New StationStatus
        <DataMember()> Public Property LastTxTime As Date
        ''' <summary>
        ''' True from the station's log-on to its log-off.
        ''' </summary>
        <DataMember()> Public Property IsInitialized As Boolean

        Public Sub New(StnMaster As StationMaster)
            Me.StnMaster = StnMaster
        End Sub

        ''' <summary>
        ''' Records a transaction of the station and logs Message, whose {0} is the station's name.
        ''' </summary>
        Public Sub LogMessage(Message As String)
            LastTxTime = Date.Now
            Logger.LogMessage(Logger.LogLevel.Debug, Message, StnMaster.Name)
        End Sub

        Public Sub SetConnected()
            IsInitialized = True
            LastTxTime = Date.Now
        End Sub

        Public Sub SetDisconnected()
            IsInitialized = False
        End Sub
    End Class

    ''' <summary>
    ''' Whether one of the service's databases is in use and connected.
    ''' </summary>
    <DataContract()>
    Public Class DatabaseStatus
        <DataMember()> Public Property Name As String
        <DataMember()> Public Property IsEnabled As Boolean
        <DataMember()> Public Property IsConnected As Boolean
        <DataMember()> Public Property Info As String

        Public Sub New(Name As String, IsEnabled As Boolean, Info As String)
            Me.Name = Name
            Me.IsEnabled = IsEnabled
            Me.Info = Info
        End Sub

        Public Sub SetState(IsConnected As Boolean, Info As String)
            Me.IsConnected = IsConnected
            Me.Info = Info
        End Sub
    End Class

End Namespace
