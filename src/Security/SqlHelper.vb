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

    Private Shared Function GetCommand(ByVal conn As SqlConnection, ByVal commandType As CommandType, ByVal commandText As String, ByVal parameterValues() As Object) As SqlCommand
        Dim cmd As New SqlCommand(commandText, conn)
        cmd.CommandType = commandType
        If parameterValues IsNot Nothing Then
            For Each value As Object In parameterValues
                cmd.Parameters.Add(New SqlParameter(String.Empty, If(value, DBNull.Value)))
            Next
        End If
        Return cmd
    End Function
End Class
End Namespace
