' Stand-in for SQL Server: listens on a loopback TCP port, speaks enough TDS 7.4 for SqlClient and hands
' every statement to SQLite. Each database is one SQLite file, <name>.db, in the data folder.
'
' Usage: SqlServerStub.exe <port, 0 for a free one> <data folder> <login> <password> [<database>=<sql file> ...]
' A database named with a SQL file is created from that file when its SQLite file is missing. The first
' line written to standard output is "127.0.0.1,<port>", the server name to connect to.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Mono.Data.Sqlite

Module Program

    Friend DataFolder As String
    Friend LoginName As String
    Friend LoginPassword As String

    Sub Main(ByVal args As String())
        DataFolder = args(1)
        LoginName = args(2)
        LoginPassword = args(3)
        Directory.CreateDirectory(DataFolder)
        For i As Integer = 4 To args.Length - 1
            Dim pair As String() = args(i).Split(New Char() {"="c}, 2)
            If Not File.Exists(DatabaseFile(pair(0))) Then CreateDatabase(pair(0), pair(1))
        Next

        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("127.0.0.1," & CType(listener.LocalEndpoint, IPEndPoint).Port)
        Console.Out.Flush()
        Do
            Dim session As New TdsSession(listener.AcceptTcpClient())
            Dim t As New Thread(AddressOf session.Run)
            t.IsBackground = True
            t.Start()
        Loop
    End Sub

    Friend Function DatabaseFile(ByVal name As String) As String
        Return Path.Combine(DataFolder, name & ".db")
    End Function

    Friend Function OpenDatabase(ByVal name As String) As SqliteConnection
        Dim con As New SqliteConnection("Data Source=" & DatabaseFile(name) & ";Version=3;Default Timeout=30")
        con.Open()
        Return con
    End Function

    Private Sub CreateDatabase(ByVal name As String, ByVal sqlFile As String)
        Using con As SqliteConnection = OpenDatabase(name), cmd As New SqliteCommand(File.ReadAllText(sqlFile), con)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

End Module
