' STAND-IN: Microsoft SQL Server can't be had here. This small TDS 7.4 listener on 127.0.0.1 takes
' what System.Data.SqlClient sends (PRELOGIN without encryption, LOGIN7, SQL batches, RPC
' sp_executesql, transaction manager requests, attention) and hands every statement to SQLite,
' which does the SQL work, answering in TDS.
' Usage: SqlServer <port> [database file] [script.sql ...]; without a database file a temporary
' one is used, and the scripts are run in order at start.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Microsoft.Data.Sqlite

Module Program
    Friend ConnectionString As String

    Function Main(ByVal Args() As String) As Integer
        Dim Port As Integer = Integer.Parse(Args(0))
        Dim DatabaseFile As String = Args.Skip(1).FirstOrDefault(Function(a) Not a.EndsWith(".sql", StringComparison.OrdinalIgnoreCase))
        If DatabaseFile Is Nothing Then
            DatabaseFile = Path.Combine(Path.GetTempPath(), "sqlserver-standin-" & Guid.NewGuid.ToString("N") & ".db")
        End If
        ConnectionString = "Data Source=" & DatabaseFile & ";Default Timeout=30;Pooling=False"
        Using Db As New SqliteConnection(ConnectionString)
            Db.Open()
            Using Cmd As SqliteCommand = Db.CreateCommand()
                Cmd.CommandText = "PRAGMA journal_mode=WAL"
                Cmd.ExecuteNonQuery()
                For Each Script As String In Args.Skip(1).Where(Function(a) a.EndsWith(".sql", StringComparison.OrdinalIgnoreCase))
                    Cmd.CommandText = File.ReadAllText(Script)
                    Cmd.ExecuteNonQuery()
                Next
            End Using
        End Using
        Dim Listener As New TcpListener(IPAddress.Loopback, Port)
        Listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" & Port & ", database " & DatabaseFile)
        Do
            Dim Client As TcpClient = Listener.AcceptTcpClient()
            Dim Worker As New Thread(Sub() Serve(Client)) With {.IsBackground = True}
            Worker.Start()
        Loop
    End Function

    Private Sub Serve(ByVal Client As TcpClient)
        Try
            Using Session As New TdsSession(Client.GetStream())
                Session.Run()
            End Using
            Client.Dispose()
        Catch ex As IOException
        Catch ex As Exception
            Console.Error.WriteLine("SQL Server stand-in: " & ex.ToString)
        End Try
    End Sub
End Module
