' Stand-in for the maker's general library (RenleTro.Tools): the members that the service calls.
Namespace RenleTro.Tools
    ''' <summary>
    ''' Conversions of database values, with a default for Nothing and DBNull.
    ''' </summary>
    Public NotInheritable Class ValueTools
        Private Sub New()
        End Sub

        Private Shared Function IsMissing(Value As Object) As Boolean
            Return Value Is Nothing OrElse TypeOf Value Is DBNull
        End Function

        Public Shared Function MakeNotNothing(Value As Object, DefaultValue As String, TrimValue As Boolean) As String
            If IsMissing(Value) Then Return DefaultValue
            Return If(TrimValue, Value.ToString().Trim(), Value.ToString())
        End Function

        Public Shared Function MakeInt32(Value As Object, DefaultValue As Integer) As Integer
            If IsMissing(Value) Then Return DefaultValue
            Return Convert.ToInt32(Value)
        End Function

        Public Shared Function MakeDate(Value As Object, DefaultValue As Date) As Date
            If IsMissing(Value) Then Return DefaultValue
            Return Convert.ToDateTime(Value)
        End Function
    End Class
End Namespace
