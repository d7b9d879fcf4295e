Imports System.Runtime.Serialization
Imports System.ServiceModel

Namespace RenleTro.GalaxyTrack.IxreLia.Core

    ''' <summary>
    ''' The service that the reader stations call. A station is known by the address it calls from.
    ''' </summary>
    <ServiceContract()>
    Public Interface IGalaxyTrackData
        <OperationContract()> Function GetVersion() As String
        <OperationContract()> Function StationLogOn() As StationReply
        <OperationContract()> Function StationLogOff() As StationReply
        <OperationContract()> Function SetStationStatus(UpTime As TimeSpan, IsEnabled As Boolean, IsRunning As Boolean, ReaderOnLine As Boolean) As StationReply
        <OperationContract()> Function LogTagObservation(TagObs As TagObservation) As StationReply
        <OperationContract()> Function LookupEPCTagBySerialNumber(SerialNumber As String) As TagLookupReply
        <OperationContract()> Function LogInventory(InventoryId As String, InventoryList() As InventoryObservation) As StationReply
        <OperationContract()> Function LogInventoryObservation(InventoryObs As InventoryObservation) As StationReply
    End Interface

    Public NotInheritable Class GalaxyTrackData
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The result of a station's call: zero and above is a success, below zero an error.
        ''' </summary>
        Public Enum ErrorCode
            SUCCESS = 0
            LOG_TAG_OBSERVATION_SUCCESS = 1
            LOG_INVENTORY_SUCCESS = 2
            LOG_INVENTORY_SUCCESS_BUT_EMPTY_LIST = 3
            GENERAL_ERROR = -1
            GALAXY_DB_CONNECTION_FAILED = -2
            TAG_ID_NOT_FOUND_IN_DATABASE = -3
            LOG_TAG_OBSERVATION_FAILED = -4
            LOG_INVENTORY_FAILED = -5
        End Enum
    End Class

    ''' <summary>
    ''' The answer to a station: a result code and message and, once the station is known, its details.
    ''' </summary>
    <DataContract()>
    Public Class StationReply
        <DataMember()> Public Property ErrCode As GalaxyTrackData.ErrorCode
        <DataMember()> Public Property ErrMsg As String
        <DataMember()> Public Property CurrentTime As Date
        <DataMember()> Public Property Name As String
        <DataMember()> Public Property Description As String
        <DataMember()> Public Property StationID As String
        <DataMember()> Public Property StationAlias As String
        <DataMember()> Public Property License As String

        Public Sub New(ErrCode As GalaxyTrackData.ErrorCode, ErrMsg As String)
            Me.ErrCode = ErrCode
            Me.ErrMsg = ErrMsg
        End Sub

        Public Sub New(Name As String, Description As String, StationID As String, StationAlias As String, License As String)
            Me.New(GalaxyTrackData.ErrorCode.SUCCESS, "")
            Me.Name = Name
            Me.Description = Description
            Me.StationID = StationID
            Me.StationAlias = StationAlias
            Me.License = License
        End Sub

        Public ReadOnly Property IsError As Boolean
            Get
                Return ErrCode < GalaxyTrackData.ErrorCode.SUCCESS
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The answer to an EPC look-up: the tag's EPC when it was found.
    ''' </summary>
    <DataContract()>
    Public Class TagLookupReply
        Inherits StationReply
        <DataMember()> Public Property EPC As String

        Public Sub New(ErrCode As GalaxyTrackData.ErrorCode, ErrMsg As String)
            MyBase.New(ErrCode, ErrMsg)
        End Sub

        Public Sub New(EPC As String)
            MyBase.New(GalaxyTrackData.ErrorCode.SUCCESS, "")
            Me.EPC = EPC
        End Sub
    End Class

    ''' <summary>
    ''' A station's record, or the error met while looking it up.
    ''' </summary>
    <DataContract()>
    Public Class StationMaster
        <DataMember()> Public Property Name As String
        <DataMember()> Public Property Description As String
        <DataMember()> Public Property MasterName As String
        <DataMember()> Public Property StationID As String
        <DataMember()> Public Property StationAlias As String
        <DataMember()> Public Property License As String
        <DataMember()> Public Property ErrCode As GalaxyTrackData.ErrorCode
        <DataMember()> Public Property ErrMsg As String

        Public Sub New()
        End Sub

        Public Sub New(ErrCode As GalaxyTrackData.ErrorCode, ErrMsg As String)
            Me.ErrCode = ErrCode
            Me.ErrMsg = ErrMsg
        End Sub

        Public ReadOnly Property IsError As Boolean
            Get
                Return ErrCode < GalaxyTrackData.ErrorCode.SUCCESS
            End Get
        End Property

        ''' <summary>
        ''' The address the station calls from: a station's alias is the reader address it is
        ''' registered under (its ReaderId).
        ''' </summary>
        Public ReadOnly Property ClientAddress As String
            Get
                Return StationAlias
            End Get
        End Property

        ''' <summary>
        ''' True when Name, Description or StationAlias differ from Other's.
        ''' </summary>
        Public Function CompareDetailFields(Other As StationMaster) As Boolean
            Return Name <> Other.Name OrElse Description <> Other.Description OrElse StationAlias <> Other.StationAlias
        End Function
    End Class

    ''' <summary>
    ''' What a station reports of itself, and whether it is on line.
    ''' </summary>
    <DataContract()>
    Public Class StationStatus
        <DataMember()> Public Property UpTime As TimeSpan
        <DataMember()> Public Property IsOnLine As Boolean
        <DataMember()> Public Property IsEnabled As Boolean
        <DataMember()> Public Property IsRunning As Boolean
        <DataMember()> Public Property ReaderIsOnLine As Boolean

        Public Sub New()
        End Sub

        ''' <summary>
        ''' A status that a station reports, so the station is on line.
        ''' </summary>
        Public Sub New(UpTime As TimeSpan, IsEnabled As Boolean, IsRunning As Boolean, ReaderIsOnLine As Boolean)
            Me.UpTime = UpTime
            Me.IsOnLine = True
            Me.IsEnabled = IsEnabled
            Me.IsRunning = IsRunning
            Me.ReaderIsOnLine = ReaderIsOnLine
        End Sub

        Public Sub Copy(Source As StationStatus)
            UpTime = Source.UpTime
            IsOnLine = Source.IsOnLine
            IsEnabled = Source.IsEnabled
            IsRunning = Source.IsRunning
            ReaderIsOnLine = Source.ReaderIsOnLine
        End Sub
    End Class

    ''' <summary>
    ''' A station's change from one status to another. The changes are taken when it is made, so
    ''' the old status may be overwritten afterwards.
    ''' </summary>
    Public Class StationStatusEvent
        Public ReadOnly Property StnConfig As StationMaster
        Public ReadOnly Property NewStatus As StationStatus
        Public ReadOnly Property IsOnLineChanged As Boolean
        Public ReadOnly Property IsEnabledChanged As Boolean
        Public ReadOnly Property IsRunningChanged As Boolean
        Public ReadOnly Property ReaderOnLineChanged As Boolean

        Public Sub New(StnConfig As StationMaster, OldStatus As StationStatus, NewStatus As StationStatus)
            Me.StnConfig = StnConfig
            Me.NewStatus = NewStatus
            IsOnLineChanged = OldStatus.IsOnLine <> NewStatus.IsOnLine
            IsEnabledChanged = OldStatus.IsEnabled <> NewStatus.IsEnabled
            IsRunningChanged = OldStatus.IsRunning <> NewStatus.IsRunning
            ReaderOnLineChanged = OldStatus.ReaderIsOnLine <> NewStatus.ReaderIsOnLine
        End Sub

        Public ReadOnly Property IsUpdated As Boolean
            Get
                Return IsOnLineChanged OrElse IsEnabledChanged OrElse IsRunningChanged OrElse ReaderOnLineChanged
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A tag's identity as read from its ID.
    ''' </summary>
    <DataContract()>
    Public Class ParsedTag
        <DataMember()> Public Property TagType As Integer
        <DataMember()> Public Property SerialNumber As Long
        <DataMember()> Public Property SequenceNumber As Short
        <DataMember()> Public Property Hash As Integer
    End Class

    ''' <summary>
    ''' One reading of a tag by a station.
    ''' </summary>
    <DataContract()>
    Public Class TagObservation
        <DataMember()> Public Property RecordId As Long
        <DataMember()> Public Property Timestamp As Date
        <DataMember()> Public Property TagID As String
        <DataMember()> Public Property ParsedTag As ParsedTag
        <DataMember()> Public Property StationName As String
        <DataMember()> Public Property ReaderId As Integer
        <DataMember()> Public Property Antenna As Integer
        <DataMember()> Public Property Power As Integer
        <DataMember()> Public Property Result As Integer
        <DataMember()> Public Property ErrorCode As Integer
        <DataMember()> Public Property Code1 As String
        ''' <summary>
        ''' The tag's 96-bit EPC, in hexadecimal.
        ''' </summary>
        <DataMember()> Public Property UserEpc96 As String
        <DataMember()> Public Property UserId As Byte()
        <DataMember()> Public Property DeviceSerialNumber As String

        ''' <summary>
        ''' The 12 bytes of UserEpc96; Nothing without an EPC.
        ''' </summary>
        Public Function S_EPC96() As Byte()
            If UserEpc96 Is Nothing Then Return Nothing
            Dim Bytes(UserEpc96.Length \ 2 - 1) As Byte
            For i As Integer = 0 To Bytes.Length - 1
                Bytes(i) = Convert.ToByte(UserEpc96.Substring(i * 2, 2), 16)
            Next
            Return Bytes
        End Function
    End Class

    ''' <summary>
    ''' One item counted in an inventory.
    ''' </summary>
    <DataContract()>
    Public Class InventoryObservation
        <DataMember()> Public Property InventoryId As String
        <DataMember()> Public Property SerialNumber As String
        <DataMember()> Public Property ModelNumber As String
        <DataMember()> Public Property Quantity As Integer
        <DataMember()> Public Property Location As String
        <DataMember()> Public Property ScanTimestamp As Date
    End Class

End Namespace
