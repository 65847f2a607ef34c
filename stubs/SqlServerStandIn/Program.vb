' SqlServerStandIn: a stand-in for SQL Server, used only to run the project here. It speaks enough
' TDS for System.Data.SqlClient and hands the work to PostgreSQL through Npgsql.
' Program: listens on 127.0.0.1:<port>; each TDS connection gets a thread and its own PostgreSQL
' connection.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program
    Function Main(args As String()) As Integer
        Dim port As Integer
        If args.Length <> 2 OrElse Not Integer.TryParse(args(0), port) Then
            Console.Error.WriteLine("usage: SqlServerStandIn <port> ""<Npgsql connection string>""")
            Return 2
        End If
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SqlServerStandIn listening on 127.0.0.1:" & port)
        Do
            Dim session As New TdsSession(listener.AcceptTcpClient(), args(1))
            Dim t As New Thread(AddressOf session.Run) With {.IsBackground = True}
            t.Start()
        Loop
    End Function
End Module
