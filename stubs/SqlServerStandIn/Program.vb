' The SQL Server stand-in, for machines that have no SQL Server: it listens where SQL Server would
' (127.0.0.1, port 1433 unless STANDIN_PORT says otherwise) and gives each connection a TdsSession,
' which hands the sign-in and the batches on to PostgreSQL (PGHOST and PGPORT, else 127.0.0.1:5432).
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program

    Sub Main()
        Dim intPort As Integer = CInt(If(Environment.GetEnvironmentVariable("STANDIN_PORT"), "1433"))
        Dim objListener As New TcpListener(IPAddress.Loopback, intPort)
        objListener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & intPort)
        Do
            Dim objSession As New TdsSession(objListener.AcceptTcpClient())
            Dim objThread As New Thread(AddressOf objSession.Run)
            objThread.IsBackground = True
            objThread.Start()
        Loop
    End Sub

End Module
