' Stand-in for Microsoft SQL Server: listens on 127.0.0.1 and serves each TDS connection in a
' session of its own. Usage: SqlServer [port] [data folder]
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program

    Sub Main(args As String())
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 1433)
        Dim dataFolder As String = Path.GetFullPath(If(args.Length > 1, args(1), "data"))
        Dim server As New Server(dataFolder)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & port & ", data in " & dataFolder)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            client.NoDelay = True
            Dim session As New Session(server, client)
            Dim thread As New Thread(AddressOf session.Run) With {.IsBackground = True}
            thread.Start()
        Loop
    End Sub

End Module
