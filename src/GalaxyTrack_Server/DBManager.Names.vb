Namespace GalaxyTrack_Server
''' <summary>
''' The column names of the station table (StationMaster).
''' </summary>
Public NotInheritable Class GalaxyTrackServer
    ''' <summary>
    ''' Private constructor: the class only holds constants and is never created.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Const fnStationName As String = "StationName"
    ''' <summary>
    ''' A station's description is stored in the StationEmail column and its alias in ReaderId, so
    ''' rows must be read by these column names, not by the StationMaster property names.
    ''' </summary>
    Public Const fnStationDescription As String = "StationEmail"
    Public Const fnStationMaster As String = "MasterName"
    Public Const fnStationAlias As String = "ReaderId"
End Class

Partial Public Class DBManager

    ''' <summary>
    ''' A single shared instance is made when the class is first used; SQLHelper.GetConnection also
    ''' takes its connections from it.
    ''' </summary>
    Public Shared ReadOnly Property Instance As New DBManager

    ''' <summary>
    ''' The primary database, as the settings give it now.
    ''' </summary>
    Protected Overrides ReadOnly Property ConnectionString As String
        Get
            ' GetConnection reads this on each new connection, so a changed setting reaches later
            ' connections only.
            Return App2.ConnectionStrings.GetConnectionString()
        End Get
    End Property

#Region "Names"
    'Columns of TagObservationLog
    Private Const ReqRecordId As String = "RecordId"
    Private Const LogTimestamp As String = "Timestamp"
    Private Const ObTagID As String = "TagID"
    Private Const ObStation As String = "StationName"
    Private Const ObReaderId As String = "ReaderId"
    Private Const ObAntenna As String = "Antenna"
    Private Const ObResult As String = "Result"
    Private Const ObErrorCode As String = "ErrorCode"
    Private Const ObCode1 As String = "Code1"

    'Parameters
    Private Const PrmLogTimestamp As String = "@Timestamp"
    Private Const PrmLogLevel As String = "@LogLevel"
    Private Const PrmLogMessage As String = "@LogMessage"
    Private Const PrmStationName As String = "@StationName"
    Private Const PrmStationDescription As String = "@StationEmail"
    Private Const PrmStationMaster As String = "@MasterName"
    ''' <summary>
    ''' The alias parameter fills the ReaderId column in both the insert and the update.
    ''' </summary>
    Private Const PrmStationAlias As String = "@StationAlias"
    Private Const PrmTagID As String = "@TagID"
    Private Const PrmTagType As String = "@TagType"
    Private Const PrmTagSerialNumber As String = "@TagSerialNumber"
    Private Const PrmTagSeqNum As String = "@TagSeqNum"
    Private Const PrmTagHash As String = "@TagHash"
    Private Const PrmReaderId As String = "@ReaderId"
    Private Const PrmAntennaId As String = "@Antenna"
    Private Const PrmResult As String = "@Result"
    Private Const PrmErrorCode As String = "@ErrorCode"
    Private Const PrmCode1 As String = "@Code1"
    Private Const PrmNumTrans As String = "@NumTrans"
    Private Const PrmPostDate As String = "@PostDate"
    Private Const PrmRecordId As String = "@RecordId"

    'Prefixes of the daily failure files
    Private Const TagObsFailureFile As String = "TagObsFailure"
    Private Const SqlFailureFile As String = "SqlFailure"
#End Region

#Region "Queries"
    ''' <summary>
    ''' Sorted by name, so a station list comes back in the same order on every call.
    ''' </summary>
    Private Const qGetStationList As String = "SELECT StationName, StationEmail, MasterName, ReaderId FROM StationMaster ORDER BY StationName"
    Private Const qCreateNewStation As String = "INSERT INTO StationMaster (StationName, StationEmail, MasterName, ReaderId) VALUES (@StationName, @StationEmail, @MasterName, @StationAlias)"
    ''' <summary>
    ''' StationName is the key here and is never changed; if no row has that name, no row is
    ''' changed.
    ''' </summary>
    Private Const qUpdateStation As String = "UPDATE StationMaster SET StationEmail = @StationEmail, MasterName = @MasterName, ReaderId = @StationAlias WHERE StationName = @StationName"
    Private Const qDeleteStation As String = "DELETE FROM StationMaster WHERE StationName = @StationName"
    Private Const qLogEvent As String = "INSERT INTO EventLog (Timestamp, LogLevel, LogMessage) VALUES (@Timestamp, @LogLevel, @LogMessage)"
    ''' <summary>
    ''' The parsed parts of the tag (type, serial number, sequence number and hash) are stored
    ''' beside the raw TagID.
    ''' </summary>
    Private Const qInsertTagOb As String = "INSERT INTO TagObservationLog (Timestamp, TagID, TagType, TagSerialNumber, TagSeqNum, TagHash, StationName, ReaderId, Antenna, Result, ErrorCode, Code1) " &
                                           "VALUES (@Timestamp, @TagID, @TagType, @TagSerialNumber, @TagSeqNum, @TagHash, @StationName, @ReaderId, @Antenna, @Result, @ErrorCode, @Code1)"
    Private Const qGetNumUnpostedTagObs As String = "SELECT COUNT(*) FROM TagObservationLog WHERE PostDate IS NULL"
    ''' <summary>
    ''' This fragment has no SELECT; the two queries below each put their own TOP clause in front.
    ''' Ordering by Timestamp and then RecordId gives the oldest row first, even when timestamps are
    ''' equal.
    ''' </summary>
    Private Const qUnpostedTagObs As String = "RecordId, Timestamp, TagID, StationName, ReaderId, Antenna, Result, ErrorCode, Code1 FROM TagObservationLog WHERE PostDate IS NULL ORDER BY Timestamp, RecordId"
    Private Const qGetNUnpostedTagObs As String = "SELECT TOP (@NumTrans) " & qUnpostedTagObs
    Private Const qGetNextUnpostedTagObs As String = "SELECT TOP (1) " & qUnpostedTagObs
    ''' <summary>
    ''' Once PostDate is set, the row drops out of the unposted queries, so the next call returns
    ''' the rows after it.
    ''' </summary>
    Private Const qUpdTagObPostDate As String = "UPDATE TagObservationLog SET PostDate = @PostDate WHERE RecordId = @RecordId"
#End Region

End Class
End Namespace
