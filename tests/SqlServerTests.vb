Imports System.Data.SqlClient
Imports System.IO
Imports Xunit

''' <summary>
''' Statements copied from the programs, sent through SqlClient to the SQL Server stand-in (stubs/SqlServer),
''' which .ci/run starts. The port is the stand-in's own setting.
''' </summary>
Public Class SqlServerTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own random log ID. Its rows
    ''' are then unlikely to mix with other tests' or earlier runs' rows.
    ''' </summary>
    Private ReadOnly mLogId As Integer = New Random().Next(100000, Integer.MaxValue)

    Private Shared Function Connect() As SqlConnection
        ' The config is read from the folder that holds the test assembly.
        Dim folder As String = Path.GetDirectoryName(New Uri(GetType(SqlServerTests).Assembly.CodeBase).LocalPath)
        Dim config As XDocument = XDocument.Load(Path.Combine(folder, "SqlServerStandIn.exe.config"))
        ' Takes the value of the first <add> element whose key is "Port", found anywhere in the
        ' document.
        Dim port As String = config...<add>.First(Function(a) a.@key = "Port").@value
        Dim conn As New SqlConnection("Data Source=127.0.0.1," & port & ";Initial Catalog=MyriadLogging;User ID=GaldeLio;Password=GaldeLio")
        conn.Open()
        Return conn
    End Function

    ''' <summary>The recorder's queued segment insert (MLRecorderInstance5 ModMain.ConversionAndEvents.vb).</summary>
    Private Sub AddSegment(conn As SqlConnection, endUtc As Date)
        ' The segment spans the minute ending at endUtc. Both times are written into the text
        ' inside CONVERT(datetime2, …) and are not sent as parameters.
        Dim sql As String = $"INSERT INTO [Segment] (LogID, Filename, PreviewFilename, StartTime, EndTime, Standardised, Archived) VALUES ({mLogId}, 'a.wav', '', CONVERT(datetime2, '{endUtc.AddMinutes(-1).ToString("yyyy-MM-dd HH:mmm:sss.fffffff")}'), CONVERT(datetime2,'{endUtc.ToString("yyyy-MM-dd HH:mmm:sss.fffffff")}'), 0,0);"
        Using cmd As New SqlCommand(sql, conn)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    <Fact>
    Public Sub EventInsertReturnsItsScopeIdentity()
        Dim startUtc As Date = Date.UtcNow
        Using conn = Connect()
            ' Three statements go in one batch separated by line feeds. ExecuteScalar returns the
            ' first column of the SELECT's first row.
            Using cmd As New SqlCommand("USE MyriadLogging;" & vbLf &
                                        "INSERT INTO [Events] (LogId,Description,Title,Artist,Type,SubType,Source,StartTime, EndTime) VALUES (@LogId,@Description,@Title,@Artist,@Type,@SubType,@Source,@StartTime, @EndTime)" & vbLf &
                                        "SELECT SCOPE_IDENTITY() AS NEWID FROM [Events]", conn)
                cmd.Parameters.AddWithValue("@LogId", mLogId)
                cmd.Parameters.AddWithValue("@Description", "Now Playing")
                ' DBNull.Value sends SQL NULL. A parameter whose value is Nothing is not sent at
                ' all.
                cmd.Parameters.AddWithValue("@Title", DBNull.Value)
                cmd.Parameters.AddWithValue("@Artist", "Artist")
                cmd.Parameters.AddWithValue("@Type", 1)
                cmd.Parameters.AddWithValue("@SubType", 5)
                cmd.Parameters.AddWithValue("@Source", 0)
                cmd.Parameters.AddWithValue("@StartTime", startUtc)
                cmd.Parameters.AddWithValue("@EndTime", startUtc.AddSeconds(30))
                Dim id As Long = CLng(cmd.ExecuteScalar())

                ' The command and its parameters are reused, and only @LogId appears in the new
                ' text.
                cmd.CommandText = "SELECT * FROM [Events] WHERE LogId = @LogId"
                Using reader = cmd.ExecuteReader()
                    Assert.True(reader.Read())
                    ' SCOPE_IDENTITY comes back as a decimal, so both sides are converted to Long.
                    Assert.Equal(id, CLng(reader("ID")))
                    Assert.Equal("Now Playing", reader("Description"))
                    Assert.True(IsDBNull(reader("Title")))
                    ' Allows 10 ms either side of 30 seconds for datetime rounding.
                    Assert.InRange(CDate(reader("EndTime")) - startUtc, TimeSpan.FromSeconds(29.99), TimeSpan.FromSeconds(30.01))
                End Using
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub LogProcessorDeletesOnlyExpiredSegments()
        Using conn = Connect()
            ' One segment ends 3 hours ago and the other ends now.
            AddSegment(conn, Date.UtcNow.AddHours(-3))
            AddSegment(conn, Date.UtcNow)
            Dim tran As SqlTransaction = conn.BeginTransaction
            Using cmd As SqlCommand = conn.CreateCommand
                cmd.Transaction = tran
                ' With @DeleteHours at -2 the cutoff is 2 hours ago, so only the segment that
                ' ended 3 hours ago matches, which gives 1 row.
                cmd.CommandText = "USE MyriadLogging;DELETE FROM [Segment] WHERE LogID = @LogID AND [EndTime] < DATEADD(hour, @DeleteHours,SYSUTCDATETIME())"
                cmd.Parameters.AddWithValue("@DeleteHours", -2)
                cmd.Parameters.AddWithValue("@LogID", mLogId)
                Assert.Equal(1, cmd.ExecuteNonQuery)
                tran.Commit()
            End Using
            Using cmd As New SqlCommand("SELECT COUNT([ID]) FROM [Segment] WHERE LogID = " & mLogId, conn)
                ' After the commit, only the recent segment is left for this log.
                Assert.Equal(1, cmd.ExecuteScalar)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub LogProcessorSelectsTenSegmentsAtATime()
        Using conn = Connect()
            ' Twelve segments end between 2 hours 1 minute and 2 hours 12 minutes ago. All of them
            ' fall before the 1-hour cutoff, so TOP 10 is what limits the result.
            For i = 1 To 12
                AddSegment(conn, Date.UtcNow.AddHours(-2).AddMinutes(-i))
            Next
            ' String.Format writes the database name, the log ID and the hours into the text, and
            ' {2} = 1 gives DATEADD(hour,-1, …).
            Using cmd As New SqlCommand(String.Format("USE {0};SELECT TOP 10 [ID],[Filename] FROM [Segment] WHERE LogID = {1} AND [EndTime] < DATEADD(hour,-{2}, SYSUTCDATETIME()) AND [Standardised]=0 AND [Archived]=0",
                                                      "MyriadLogging", mLogId, 1), conn)
                Dim table As New DataTable
                table.Load(cmd.ExecuteReader)
                Assert.Equal(10, table.Rows.Count)
                Assert.Equal("a.wav", table.Rows(0)("Filename"))
            End Using
        End Using
    End Sub

    ''' <summary>UIStream.Save: a new log row and its @@IDENTITY, then the adapter update of the row.</summary>
    <Fact>
    Public Sub AdapterUpdatesLogRow()
        Using conn = Connect()
            Dim id As Integer
            Using com As New SqlCommand("INSERT INTO [Log] ([Name],[StreamType],[RootDirectory],[RequestedState]) VALUES (@StreamName,@StreamType,@RootDirectory,@RequestedState)", conn)
                com.Parameters.AddWithValue("@StreamName", "Log A")
                com.Parameters.AddWithValue("@StreamType", 1)
                com.Parameters.AddWithValue("@RootDirectory", "/tmp/a")
                com.Parameters.AddWithValue("@RequestedState", 1)
                com.ExecuteNonQuery()
                ' @@IDENTITY is read on the same connection right after the insert.
                com.CommandText = "SELECT @@IDENTITY AS NEWID FROM [Log]"
                Using rs = com.ExecuteReader
                    If rs.Read Then id = CInt(Val(rs("NEWID")))
                End Using
            End Using

            Using da As New SqlDataAdapter
                da.SelectCommand = New SqlCommand("SELECT * FROM [Log] WHERE ID = " & id, conn)
                ' @StreamName and @RootDirectory are fixed values and are not bound to columns.
                ' The update therefore writes /tmp/b even though only Name changes in the row.
                da.UpdateCommand = New SqlCommand("UPDATE [Log] SET Name = @StreamName, RootDirectory = @RootDirectory WHERE ID = @ID", conn)
                da.UpdateCommand.Parameters.AddWithValue("@StreamName", "Log B")
                da.UpdateCommand.Parameters.AddWithValue("@RootDirectory", "/tmp/b")
                Dim pkP As SqlParameter = da.UpdateCommand.Parameters.Add("@ID", SqlDbType.Int)
                pkP.SourceColumn = "ID"
                ' @ID takes the row's original ID value, which identifies the row to update.
                pkP.SourceVersion = DataRowVersion.Original
                Dim dt As New DataTable
                da.Fill(dt)
                Dim row As DataRow = dt.Rows(0)
                row("Name") = "Log B"
                ' Update sends only rows whose state is Modified. Assigning Name marks the row, so
                ' one row is affected.
                Assert.Equal(1, da.Update(New DataRow() {row}))
            End Using

            Using cmd As New SqlCommand("USE MyriadLogging;SELECT * FROM [Log] WHERE ID = " & id, conn)
                Using reader = cmd.ExecuteReader
                    Assert.True(reader.Read)
                    Assert.Equal("Log B", reader("Name"))
                    Assert.Equal("/tmp/b", reader("RootDirectory"))
                    ' StreamType is not in the UPDATE, so the inserted 1 must remain.
                    Assert.Equal(1, reader("StreamType"))
                End Using
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub FailingStatementRaisesSqlException()
        Using conn = Connect()
            Using cmd As New SqlCommand("USE MyriadLogging;SELECT [NoSuchColumn] FROM [Log]", conn)
                ' A column that does not exist must surface as a SqlException.
                Assert.Throws(Of SqlException)(Sub() cmd.ExecuteScalar())
            End Using
        End Using
    End Sub

End Class
