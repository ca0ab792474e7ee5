' Stand-in for SQL Server: holds only what SepPdv and Mono's SqlClient send. It listens on
' 127.0.0.1 (port 1433 unless given) and serves each connection on a thread of its own.
Module Program
    Function Main(ByVal args As String()) As Integer
        Dim intPort As Integer = If(args.Length > 0, CInt(args(0)), 1433)
        Dim listener As New TcpListener(IPAddress.Loopback, intPort)
        listener.Start()
        Console.WriteLine("SqlServer stand-in listening on 127.0.0.1," & intPort)
        Do
            Dim session As New TdsSession(listener.AcceptTcpClient())
            Dim th As New Thread(AddressOf session.Run) With {.IsBackground = True}
            th.Start()
        Loop
    End Function
End Module
