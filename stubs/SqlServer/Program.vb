' Stand-in for SQL Server (the real product can't be had here): listens for TDS on 127.0.0.1 and runs the work on PostgreSQL.

Imports System.Runtime.InteropServices

Module Program
    Private _sigterm As PosixSignalRegistration

    Function Main(args As String()) As Integer
        Dim port = 1433
        Dim postgres As String = Nothing
        Dim scripts As String = Nothing
        For i = 0 To args.Length - 2
            Select Case args(i)
                Case "--port" : port = Integer.Parse(args(i + 1), CultureInfo.InvariantCulture)
                Case "--postgres" : postgres = args(i + 1)
                Case "--scripts" : scripts = args(i + 1)
            End Select
        Next
        If postgres Is Nothing Then
            Console.Error.WriteLine("Usage: SqlServer --port N --postgres ""<Npgsql connection string>"" [--scripts <folder>]")
            Return 2
        End If

        Dim engine As New Engine(postgres)
        If scripts IsNot Nothing Then engine.LoadScripts(scripts)

        ' Only loopback connections are accepted here, whereas SQL Server can listen on any
        ' address its network configuration enables.
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        ' SIGTERM or Ctrl-C: stop accepting; Main returns and the connection threads (background) end with it.
        _sigterm = PosixSignalRegistration.Create(PosixSignal.SIGTERM, Sub(ctx) listener.Stop())
        AddHandler Console.CancelKeyPress, Sub(sender, e)
                                               e.Cancel = True
                                               listener.Stop()
                                           End Sub
        Console.WriteLine($"SqlServer stand-in listening on 127.0.0.1:{port}")
        Dim spid = 50
        Do
            Dim client As TcpClient
            Try
                client = listener.AcceptTcpClient()
            Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is InvalidOperationException
                Return 0
            End Try
            spid = If(spid >= 32000, 51, spid + 1)
            Dim connection As New TdsConnection(client, engine, spid)
            Dim thread As New Thread(AddressOf connection.Run) With {.IsBackground = True}
            thread.Start()
        Loop
    End Function
End Module
