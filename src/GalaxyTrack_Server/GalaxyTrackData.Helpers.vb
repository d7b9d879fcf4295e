Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports RenleTro.Logger
Imports ErrorCode = RenleTro.GalaxyTrack.IxreLia.Core.GalaxyTrackData.ErrorCode

Namespace GalaxyTrack_Server
Partial Public Class GalaxyTrackData

#Region "Constants"
    ''' <summary>
    ''' The stored procedure that logs a tag observation; it returns its ErrorCode as a scalar.
    ''' </summary>
    Private Const RET_PROC_MSG As String = "spLogTagObservation"

    Private Const ERR_MSG_SUCCESS As String = ""
    Private Const ERR_MSG_CONNECTION_FAILED As String = "Galaxy database connection failed"
    Private Const ERR_MSG_TAG_NOT_FOUND_IN_DB As String = "Tag not found in database"
    ''' <summary>
    ''' {0} the table, {1} the value looked up, {2} the request that looked it up.
    ''' </summary>
    Private Const ERR_MSG_NOT_FOUND_IN_DB As String = "{0}: '{1}' not found ({2})"
    Private Const ERR_MSG_sp_StationLogon As String = "station logon"

    ''' <summary>
    ''' The sizes of the station name and alias columns, in characters.
    ''' </summary>
    Private Const STN_NAMED_SIZE As Integer = 50
    Private Const STN_ALIAS_SIZE As Integer = 50
    ''' <summary>
    ''' The longest tag user id, in bits.
    ''' </summary>
    Private Const RFID_UID_LIMIT As Integer = 512
#End Region

#Region "Helpers"
    ''' <summary>
    ''' The result of the last stored procedure checked by CheckReturnMsg.
    ''' </summary>
    Private Class ReturnMessage
        Public ReadOnly Code As ErrorCode
        Public ReadOnly Text As String

        Public Sub New(Code As ErrorCode, Text As String)
            Me.Code = Code
            Me.Text = Text
        End Sub
    End Class

    Private RetMessage As New ReturnMessage(ErrorCode.GENERAL_ERROR, "")

    Private Shared Function CreateCommand(ProcedureName As String, conn As SqlConnection) As SqlCommand
        Return New SqlCommand(ProcedureName, conn) With {.CommandType = CommandType.StoredProcedure}
    End Function

    ''' <summary>
    ''' Takes a procedure's scalar result, its ErrorCode, as RetMessage and returns its message.
    ''' </summary>
    Private Function CheckReturnMsg(Result As Object) As String
        If Result Is Nothing OrElse IsDBNull(Result) Then
            RetMessage = New ReturnMessage(ErrorCode.GENERAL_ERROR, "No result from the procedure")
        Else
            Dim Code As ErrorCode = CType(CInt(Result), ErrorCode)
            RetMessage = New ReturnMessage(Code, If(Code = ErrorCode.SUCCESS, ERR_MSG_SUCCESS, Code.ToString()))
        End If
        Return RetMessage.Text
    End Function

    ''' <summary>
    ''' Takes a procedure's output or return value, where the command has one, as RetMessage and
    ''' returns the message of RetMessage.
    ''' </summary>
    Private Function CheckReturnMsg(Parameters As SqlParameterCollection) As String
        For Each Prm As SqlParameter In Parameters
            If Prm.Direction <> ParameterDirection.Input Then Return CheckReturnMsg(Prm.Value)
        Next
        Return RetMessage.Text
    End Function

    ''' <summary>
    ''' A text read from the database, trimmed when asked; Nothing becomes empty.
    ''' </summary>
    Private Shared Function SanitizeString(Value As String, FieldName As String, TrimValue As Boolean) As String
        If String.IsNullOrEmpty(Value) Then
            logger.LogItem(LogLevel.Debug, "{0} is empty", FieldName)
            Return ""
        End If
        Return If(TrimValue, Value.Trim(), Value)
    End Function

    ''' <summary>
    ''' The first column of that name as text, whatever its type; Nothing for NULL.
    ''' </summary>
    Private Shared Function TypeSafeGetFirstFromReader(Reader As IDataReader, ColumnName As String) As String
        Dim Ordinal As Integer = Reader.GetOrdinal(ColumnName)
        If Reader.IsDBNull(Ordinal) Then Return Nothing
        Return Convert.ToString(Reader.GetValue(Ordinal))
    End Function

    Private Shared Function _byteArray2SqlBinary(Value As Byte()) As SqlBinary
        If Value Is Nothing Then Return SqlBinary.Null
        Return New SqlBinary(Value)
    End Function
#End Region

End Class
End Namespace
