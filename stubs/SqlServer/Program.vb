' Stands in for SQL Server: the server that the GaldeLio programs reach through System.Data.SqlClient.
' It listens on 127.0.0.1 at the port of its setting, speaks TDS 7.4 (TdsSession) and runs each
' statement on a SQLite file (Tsql). A missing file is made from the schema script Database.sql.
Imports System.Configuration
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Mono.Data.Sqlite

Module Program

    Function Main(args As String()) As Integer
        Dim port As Integer = CInt(Setting(args, "PORT", "Port", "14330"))
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        Tsql.DatabaseFile = Path.GetFullPath(Path.Combine(folder, Setting(args, "DB", "DatabaseFile", "GaldeLio.sqlite")))
        Dim connStr As String = "Data Source=" & Tsql.DatabaseFile

        If Not File.Exists(Tsql.DatabaseFile) Then
            Try
                CreateDatabase(connStr, Path.Combine(folder, "Database.sql"))
            Catch ex As Exception
                SqliteConnection.ClearAllPools()
                File.Delete(Tsql.DatabaseFile)
                Console.Error.WriteLine("Cannot create the database: " & ex.Message)
                Return 1
            End Try
        End If

        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:{0}, database {1}", port, Tsql.DatabaseFile)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            ' One background thread per connection, so that the process ends at once when it is killed.
            Dim session As New TdsSession(client, connStr)
            Dim worker As New Thread(AddressOf session.Run) With {.IsBackground = True}
            worker.Start()
        Loop
    End Function

    ''' <summary>
    ''' A command-line switch /NAME=value, else the appSetting, else the default.
    ''' </summary>
    Private Function Setting(args As String(), switchName As String, key As String, defaultValue As String) As String
        For Each arg In args
            If arg.StartsWith("/" & switchName & "=", StringComparison.OrdinalIgnoreCase) Then Return arg.Substring(switchName.Length + 2).Trim(""""c)
        Next
        Return If(ConfigurationManager.AppSettings(key), defaultValue)
    End Function

    ''' <summary>
    ''' Runs the T-SQL schema script, batch by batch (batches end at GO lines), on a new SQLite file.
    ''' </summary>
    Private Sub CreateDatabase(connStr As String, schemaFile As String)
        Dim script As String = File.ReadAllText(schemaFile)
        Using db As New SqliteConnection(connStr)
            db.Open()
            Tsql.Run(db, "PRAGMA journal_mode=WAL")
            For Each batch In Regex.Split(script, "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                For Each statement In Tsql.Split(batch)
                    Tsql.Execute(db, statement, Nothing)
                Next
            Next
        End Using
        Console.WriteLine("Created {0} from {1}", Tsql.DatabaseFile, schemaFile)
    End Sub

End Module
