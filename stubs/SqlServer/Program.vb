' Stand-in for Microsoft SQL Server, which can't be had here: listens on 127.0.0.1, speaks the part of TDS 7.4
' that System.Data.SqlClient uses (TdsConnection.vb) and hands the SQL on to one SQLite file (Database.vb).
'
'   mono SqlServerStandIn.exe <port> <SQLite file> <schema file>
'
' The SQLite file is created from the schema file on first start; the schema's procedures are read at each start.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program

    Sub Main(args As String())
        Dim procedures = Database.LoadSchema(args(2), args(1))
        Dim listener As New TcpListener(IPAddress.Loopback, Integer.Parse(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:{0}", args(0))
        Do
            Dim client = listener.AcceptTcpClient()
            Dim session As New TdsConnection(client, New Database(args(1), procedures))
            Dim worker As New Thread(AddressOf session.Run) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub

End Module
