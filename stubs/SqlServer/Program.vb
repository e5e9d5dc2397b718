' Stand-in for SQL Server, which no machine here runs and no registry serves. It listens on
' localhost, speaks as much of the TDS protocol as Mono's System.Data.SqlClient needs for what the
' One Time Download library sends, and hands every statement to SQLite (Mono.Data.Sqlite), so
' every result is SQLite's own work.
'
' Usage: mono SqlServer.exe [port, default 1433] [database file, default links.db]
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Mono.Data.Sqlite

Public Module Program

    Public Sub Main(ByVal args As String())
        Dim port As Integer = 1433
        Dim databaseFile As String = "links.db"
        If args.Length > 0 Then port = Integer.Parse(args(0))
        If args.Length > 1 Then databaseFile = args(1)

        ' One SQLite connection serves every client; the engine takes one request at a time.
        Dim database As New SqliteConnection("Data Source=" & databaseFile)
        database.Open()

        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & port & " with " & databaseFile)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim session As New TdsSession(client, New SqlEngine(database))
            Dim worker As New Thread(AddressOf session.Run)
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

End Module
