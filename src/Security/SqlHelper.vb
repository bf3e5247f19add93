Imports System.Data.SqlClient

Namespace Security.MembershipSupport
''' <summary>
''' Runs text commands and stored procedures over System.Data.SqlClient. A stored procedure gets
''' its values in the order the procedure declares its parameters; Nothing goes as DBNull.
''' </summary>
Public Class SqlHelper

    Public Shared Function ExecuteNonQuery(ByVal connectionString As String, ByVal commandType As CommandType, ByVal commandText As String) As Integer
        Using conn As New SqlConnection(connectionString)
            conn.Open()
            Return GetCommand(conn, commandType, commandText, Nothing).ExecuteNonQuery()
        End Using
    End Function

    Public Shared Function ExecuteScalar(ByVal connectionString As String, ByVal commandType As CommandType, ByVal commandText As String) As Object
        Using conn As New SqlConnection(connectionString)
            conn.Open()
            Return GetCommand(conn, commandType, commandText, Nothing).ExecuteScalar()
        End Using
    End Function

    Public Shared Function ExecuteNonQuery(ByVal connectionString As String, ByVal spName As String, ByVal ParamArray parameterValues() As Object) As Integer
        Using conn As New SqlConnection(connectionString)
            conn.Open()
            Return GetCommand(conn, CommandType.StoredProcedure, spName, parameterValues).ExecuteNonQuery()
        End Using
    End Function

    Public Shared Function ExecuteScalar(ByVal connectionString As String, ByVal spName As String, ByVal ParamArray parameterValues() As Object) As Object
        Using conn As New SqlConnection(connectionString)
            conn.Open()
            Return GetCommand(conn, CommandType.StoredProcedure, spName, parameterValues).ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' The reader owns the connection: closing the reader closes it.
    ''' </summary>
    Public Shared Function ExecuteReader(ByVal connectionString As String, ByVal spName As String, ByVal ParamArray parameterValues() As Object) As SqlDataReader
        Dim conn As New SqlConnection(connectionString)
        Try
            conn.Open()
            Return GetCommand(conn, CommandType.StoredProcedure, spName, parameterValues).ExecuteReader(CommandBehavior.CloseConnection)
        Catch
            conn.Close()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' A stored procedure with values runs as "EXEC [name] @p0, @p1, ...", which hands them over in
    ''' the order the procedure declares its parameters.
    ''' </summary>
    Private Shared Function GetCommand(ByVal conn As SqlConnection, ByVal commandType As CommandType, ByVal commandText As String, ByVal parameterValues() As Object) As SqlCommand
        Dim cmd As New SqlCommand(commandText, conn)
        cmd.CommandType = commandType
        If parameterValues IsNot Nothing AndAlso parameterValues.Length > 0 Then
            Dim names(parameterValues.Length - 1) As String
            For i As Integer = 0 To parameterValues.Length - 1
                names(i) = "@p" & i.ToString
                cmd.Parameters.AddWithValue(names(i), If(parameterValues(i), DBNull.Value))
            Next
            cmd.CommandType = CommandType.Text
            cmd.CommandText = String.Format("EXEC [{0}] {1}", commandText, String.Join(", ", names))
        End If
        Return cmd
    End Function
End Class
End Namespace
