' Stand-in for SQL Server holding the ASP.NET membership database, which can't be had on these
' machines. It listens on 127.0.0.1 at the port it is told, speaks just enough TDS 7.4 for
' System.Data.SqlClient and keeps the membership data in memory, one store per database name.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Namespace SqlServer
Module Program

    ''' <summary>
    ''' SqlServerStandIn.exe PORT: serves until the process is stopped.
    ''' </summary>
    Function Main(ByVal args() As String) As Integer
        If args.Length < 1 Then
            Console.Error.WriteLine("usage: SqlServerStandIn PORT")
            Return 2
        End If
        Dim listener As New TcpListener(IPAddress.Loopback, Integer.Parse(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:{0}", args(0))
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim session As New TdsSession(client)
            Dim worker As New Thread(AddressOf session.Run)
            worker.IsBackground = True
            worker.Start()
        Loop
    End Function

End Module
End Namespace
