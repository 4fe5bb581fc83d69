' Stand-in for SQL Server, for the tests and the example only: SQL Server can't be had here. It
' speaks just enough TDS 7.4 for Mono's System.Data.SqlClient on the loopback address and runs each
' statement on a SQLite file through Mono.Data.Sqlite.
' Usage: mono SqlServer.exe PORT DATABASE-FILE [SCRIPT.sql ...]  (the scripts run first)
Module Program
    Sub Main(ByVal Args() As String)
        Dim Source As String = "Data Source=" + Args(1) + ";Default Timeout=30"
        Using Conn As New SqliteConnection(Source)
            Conn.Open()
            For i As Integer = 2 To Args.Length - 1
                Using Cmd As New SqliteCommand(File.ReadAllText(Args(i)), Conn)
                    Cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
        Dim Listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, CInt(Args(0)))
        Listener.Start()
        Console.WriteLine("listening on 127.0.0.1:" + Args(0))
        Do
            Dim Client As New Session(Listener.AcceptTcpClient(), Source)
            Dim Worker As New Threading.Thread(AddressOf Client.Run)
            Worker.IsBackground = True
            Worker.Start()
        Loop
    End Sub
End Module
