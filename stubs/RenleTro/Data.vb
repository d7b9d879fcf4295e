' Stand-in for the maker's general library (RenleTro.Data): the members that the service calls.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text

Namespace RenleTro.Data
    ''' <summary>
    ''' Base of a data access class on SQL Server: connections, commands and parameters.
    ''' </summary>
    Public MustInherit Class SqlConnectionManager

        Protected MustOverride ReadOnly Property ConnectionString As String

        ''' <summary>
        ''' A new connection, not yet open.
        ''' </summary>
        Public Function GetConnection() As SqlConnection
            Return New SqlConnection(ConnectionString)
        End Function

        Public Function GetCommand(CommandText As String, Connection As SqlConnection) As SqlCommand
            Return New SqlCommand(CommandText, Connection)
        End Function

        ''' <summary>
        ''' A parameter whose type SqlClient infers from the value; Nothing becomes DBNull.
        ''' </summary>
        Public Function CreateParameter(Name As String, Value As Object) As SqlParameter
            ' SqlClient has no unsigned types, so a UShort goes as the next wider signed one.
            If TypeOf Value Is UShort Then Value = CInt(Value)
            Return New SqlParameter(Name, If(Value, DBNull.Value))
        End Function

        Public Function CreateParameter(Name As String, Value As Object, IsNullable As Boolean) As SqlParameter
            Dim Prm As SqlParameter = CreateParameter(Name, Value)
            Prm.IsNullable = IsNullable
            Return Prm
        End Function

        Public Function CreateParameter(Name As String, Value As Object, Type As SqlDbType, IsNullable As Boolean) As SqlParameter
            Dim Prm As SqlParameter = CreateParameter(Name, Value, IsNullable)
            Prm.SqlDbType = Type
            Return Prm
        End Function

        ''' <summary>
        ''' A command as text: its SQL and each parameter's name and value.
        ''' </summary>
        Public Function GetProperties(Command As IDbCommand) As String
            Dim Text As New StringBuilder(Command.CommandText)
            For Each Prm As IDataParameter In Command.Parameters
                Text.AppendFormat("; {0}={1}", Prm.ParameterName, Prm.Value)
            Next
            Return Text.ToString()
        End Function

        ''' <summary>
        ''' An object as text: each public property's name and value.
        ''' </summary>
        Public Function GetProperties(Item As Object) As String
            Dim Text As New StringBuilder(Item.GetType().Name)
            For Each Prop In Item.GetType().GetProperties()
                If Prop.GetIndexParameters().Length = 0 Then Text.AppendFormat("; {0}={1}", Prop.Name, Prop.GetValue(Item, Nothing))
            Next
            Return Text.ToString()
        End Function
    End Class
End Namespace
