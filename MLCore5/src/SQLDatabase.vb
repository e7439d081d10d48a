Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Text.RegularExpressions
Imports GaldeLio.HardwareServiceCore5

''' <summary>
''' Reads and writes the logging database: log and application settings, log info, segments,
''' events and hardware subscriptions.
''' </summary>
Public Class SQLDatabase

    ''' <summary>
    ''' How a hardware line of a log is used; carried in the line subscription's Tag.
    ''' </summary>
    Public Class HardwareLineUiInfo
        Public Property CaptureEnabled As Boolean
        Public Property DisplayInPlaybackEnabled As Boolean
        Public Property DisplayIndex As Integer
    End Class

    Private ReadOnly mConnStr As String

    Public Property LastError As String = ""

    Public Sub New(connStr As String)
        mConnStr = connStr
    End Sub

    Private Shared Function ReadPairs(connStr As String, sql As String, Optional logId As Integer = 0) As LogStreamSettings
        Dim result As New LogStreamSettings
        Using conn As New SqlConnection(connStr)
            conn.Open()
            Using cmd As New SqlCommand(sql, conn)
                cmd.Parameters.AddWithValue("@LogId", logId)
                Using reader = cmd.ExecuteReader
                    While reader.Read
                        result(reader.GetString(0)) = If(reader.IsDBNull(1), "", reader(1).ToString)
                    End While
                End Using
            End Using
        End Using
        Return result
    End Function

    Public Function GetLogSettings(logId As Integer) As LogStreamSettings
        Return ReadPairs(mConnStr, "USE MyriadLogging;SELECT [Name], [Value] FROM [LogSettings] WHERE [LogId] = @LogId", logId)
    End Function

    Public Function GetAppSettings() As LogStreamSettings
        Return ReadPairs(mConnStr, "USE MyriadLogging;SELECT [Item], [Value] FROM [SettingsV5]")
    End Function

    ''' <summary>
    ''' The named value of the settings, or the default when it is not there.
    ''' </summary>
    Public Function GetDictionarySetting(settings As Dictionary(Of String, String), name As String, [default] As Object) As Object
        Dim value As String = Nothing
        If settings IsNot Nothing AndAlso settings.TryGetValue(name, value) Then Return value
        Return [default]
    End Function

    ''' <summary>
    ''' The named setting of the log, or the default when it is not there or the database can't be read.
    ''' </summary>
    Public Function GetLogSetting(logId As Integer, name As String, Optional [default] As Object = "") As Object
        Try
            Return GetDictionarySetting(GetLogSettings(logId), name, [default])
        Catch ex As SqlException
            Return [default]
        End Try
    End Function

    ''' <summary>
    ''' Writes each setting of the log, replacing its earlier value, in one transaction. On failure
    ''' LastError tells why and nothing is changed.
    ''' </summary>
    Public Function SetLogSettings(settings As Dictionary(Of String, String), logId As Integer) As Boolean
        LastError = ""
        Try
            Using conn As New SqlConnection(mConnStr)
                conn.Open()
                Using use As New SqlCommand("USE MyriadLogging", conn)
                    use.ExecuteNonQuery()
                End Using
                Using tran = conn.BeginTransaction
                    For Each setting In settings
                        Using cmd As New SqlCommand("DELETE FROM [LogSettings] WHERE [LogId] = @LogId AND [Name] = @Name;INSERT INTO [LogSettings] ([LogId], [Name], [Value]) VALUES (@LogId, @Name, @Value)", conn, tran)
                            cmd.Parameters.AddWithValue("@LogId", logId)
                            cmd.Parameters.AddWithValue("@Name", setting.Key)
                            cmd.Parameters.AddWithValue("@Value", If(setting.Value, ""))
                            cmd.ExecuteNonQuery()
                        End Using
                    Next
                    tran.Commit()
                End Using
            End Using
            Return True
        Catch ex As Exception
            LastError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Per-log values the programs keep for themselves ([LogInfo]), such as when an e-mail was last sent.
    ''' </summary>
    Public Sub SetLogInfoSetting(logId As Integer, name As String, value As String)
        Using conn As New SqlConnection(mConnStr)
            conn.Open()
            Using cmd As New SqlCommand("USE MyriadLogging;DELETE FROM [LogInfo] WHERE [LogId] = @LogId AND [Name] = @Name;INSERT INTO [LogInfo] ([LogId], [Name], [Value]) VALUES (@LogId, @Name, @Value)", conn)
                cmd.Parameters.AddWithValue("@LogId", logId)
                cmd.Parameters.AddWithValue("@Name", name)
                cmd.Parameters.AddWithValue("@Value", If(value, ""))
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Function GetLogInfoSetting(conn As SqlConnection, logId As Integer, name As String, [default] As Object) As String
        Using cmd As New SqlCommand("USE MyriadLogging;SELECT [Value] FROM [LogInfo] WHERE [LogId] = @LogId AND [Name] = @Name", conn)
            cmd.Parameters.AddWithValue("@LogId", logId)
            cmd.Parameters.AddWithValue("@Name", name)
            Dim value = cmd.ExecuteScalar
            If value Is Nothing OrElse IsDBNull(value) Then Return CStr([default])
            Return value.ToString
        End Using
    End Function

    ''' <summary>
    ''' The ID and name of every log that is not deleted, by name.
    ''' </summary>
    Public Function GetLogNamesAndIds(connStr As String) As List(Of Tuple(Of Integer, String))
        Dim result As New List(Of Tuple(Of Integer, String))
        Using conn As New SqlConnection(connStr)
            conn.Open()
            Using cmd As New SqlCommand("USE MyriadLogging;SELECT [ID], [Name] FROM [Log] WHERE [RequestedState] <> @Deleted ORDER BY [Name]", conn)
                cmd.Parameters.AddWithValue("@Deleted", CInt(LogState.Deleted))
                Using reader = cmd.ExecuteReader
                    While reader.Read
                        result.Add(Tuple.Create(CInt(reader("ID")), reader("Name").ToString))
                    End While
                End Using
            End Using
        End Using
        Return result
    End Function

    Public Function GetHardwareServers() As List(Of ServerInfo)
        Dim result As New List(Of ServerInfo)
        Using conn As New SqlConnection(mConnStr)
            conn.Open()
            Using cmd As New SqlCommand("USE MyriadLogging;SELECT [ID], [Address], [Description] FROM [HardwareServers] ORDER BY [Description]", conn)
                Using reader = cmd.ExecuteReader
                    While reader.Read
                        result.Add(New ServerInfo With {.Reference = CInt(reader("ID")), .Address = reader("Address").ToString, .Description = reader("Description").ToString})
                    End While
                End Using
            End Using
        End Using
        Return result
    End Function

    Public Function LoadHardware(connStr As String, logId As Integer) As Connections
        Using conn As New SqlConnection(connStr)
            conn.Open()
            Return LoadHardware(conn, logId)
        End Using
    End Function

    ''' <summary>
    ''' The log's hardware line subscriptions, one connection per hardware server, each line tagged
    ''' with its HardwareLineUiInfo.
    ''' </summary>
    Public Function LoadHardware(conn As SqlConnection, logId As Integer) As Connections
        Dim result As New Connections
        Using cmd As New SqlCommand("USE MyriadLogging;SELECT h.*, s.[Address], s.[Description] FROM [HardwareSubs] h INNER JOIN [HardwareServers] s ON s.[ID] = h.[ServerID] WHERE h.[LogId] = @LogId ORDER BY h.[ServerID], h.[DisplayIndex]", conn)
            cmd.Parameters.AddWithValue("@LogId", logId)
            Using reader = cmd.ExecuteReader
                Dim current As Connection = Nothing
                While reader.Read
                    Dim serverId = CInt(reader("ServerID"))
                    If current Is Nothing OrElse current.Server.Reference <> serverId Then
                        ' The key is the same wherever the log's hardware is loaded, so the UI finds the lines of the recorder's events.
                        current = New Connection($"{logId}:{serverId}") With {
                            .Server = New ServerInfo With {.Reference = serverId, .Address = reader("Address").ToString, .Description = reader("Description").ToString}}
                        result.Connections.Add(current)
                    End If
                    current.LineConnections.Add(New ClientLineSubscription With {
                        .Parent = current,
                        .Reference = CInt(reader("ID")),
                        .DeviceName = DatabaseFn.SafeItem(reader, "RemoteDeviceName", ""),
                        .ServerDeviceIndex = DatabaseFn.SafeItem(reader, "RemoteDeviceIndex", 0),
                        .RemoteName = DatabaseFn.SafeItem(reader, "RemoteLineName", ""),
                        .DeviceLineIndex = DatabaseFn.SafeItem(reader, "RemoteLineIndex", 0),
                        .LocalName = DatabaseFn.SafeItem(reader, "LocalLineName", ""),
                        .Colour = Color.FromArgb(DatabaseFn.SafeItem(reader, "LocalColour", 0)),
                        .Tag = New HardwareLineUiInfo With {
                            .CaptureEnabled = DatabaseFn.SafeItem(reader, "CaptureEnabled", 0) <> 0,
                            .DisplayInPlaybackEnabled = DatabaseFn.SafeItem(reader, "DisplayEnabled", 0) <> 0,
                            .DisplayIndex = DatabaseFn.SafeItem(reader, "DisplayIndex", 0)}})
                End While
            End Using
        End Using
        Return result
    End Function

    Public Shared Function HardwareServerHasSubscriptions(connStr As String, serverRef As Integer) As Boolean
        Return CInt(Scalar(connStr, "USE MyriadLogging;SELECT COUNT(*) FROM [HardwareSubs] WHERE [ServerID] = @Ref", "@Ref", serverRef)) > 0
    End Function

    ''' <summary>
    ''' Removes the hardware server. Returns 0 when it is gone, 1 when it was not there, -1 on error.
    ''' </summary>
    Public Shared Function DeleteHardwareServer(connStr As String, serverRef As Integer) As Integer
        Try
            Using conn As New SqlConnection(connStr)
                conn.Open()
                Using cmd As New SqlCommand("USE MyriadLogging;DELETE FROM [HardwareServers] WHERE [ID] = @Ref", conn)
                    cmd.Parameters.AddWithValue("@Ref", serverRef)
                    Return If(cmd.ExecuteNonQuery > 0, 0, 1)
                End Using
            End Using
        Catch ex As Exception
            ___BRDebug.AppendException(ex)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' How many hardware events of the log the line (its HardwareSubs ID, held in [Source]) has.
    ''' </summary>
    Public Shared Function HardwareLineHasEvents(connStr As String, logId As Integer, lineRef As Integer) As Integer
        Return CInt(Scalar(connStr, "USE MyriadLogging;SELECT COUNT(*) FROM [Events] WHERE [LogId] = @LogId AND [Type] = @Type AND [Source] = @Ref",
                           "@LogId", logId, "@Type", CInt([Event].EventTypeEnum.Hardware), "@Ref", lineRef))
    End Function

    Private Shared Function Scalar(connStr As String, sql As String, ParamArray nameValues() As Object) As Object
        Using conn As New SqlConnection(connStr)
            conn.Open()
            Using cmd As New SqlCommand(sql, conn)
                For i = 0 To nameValues.Length - 2 Step 2
                    cmd.Parameters.AddWithValue(CStr(nameValues(i)), nameValues(i + 1))
                Next
                Return cmd.ExecuteScalar
            End Using
        End Using
    End Function

    Public Shared Sub MarkLogAsDeleted(connStr As String, logId As Integer)
        Scalar(connStr, "USE MyriadLogging;UPDATE [Log] SET [RequestedState] = @State WHERE [ID] = @ID", "@State", CInt(LogState.Deleted), "@ID", logId)
    End Sub

    ''' <summary>
    ''' Runs the statement in the background; a failure only goes to the debug log.
    ''' </summary>
    Public Shared Sub FireAndForget(connStr As String, sql As String)
        Task.Run(Sub()
                     Try
                         Scalar(connStr, sql)
                     Catch ex As Exception
                         ___BRDebug.AppendException(ex)
                     End Try
                 End Sub)
    End Sub

    ''' <summary>
    ''' Notes in setting Database.LastAccessedTime (UTC) that the service is using the database.
    ''' </summary>
    Public Shared Async Function UpdateDatabaseLastAccessedTime(connStr As String) As Task
        Await Task.Run(Sub()
                           Using conn As New SqlConnection(connStr)
                               conn.Open()
                               WriteSettingToDatabase(conn, "Database.LastAccessedTime", Date.UtcNow.ToFixedFormat(DateFormatEnum.dfYYYYMMDDHHMMSS), "")
                           End Using
                       End Sub)
    End Function

    Public Shared Function GetLogsIdsWithState(conn As SqlConnection, state As LogState) As List(Of Integer)
        Dim result As New List(Of Integer)
        Using cmd As New SqlCommand("USE MyriadLogging;SELECT [ID] FROM [Log] WHERE [RequestedState] = @State", conn)
            cmd.Parameters.AddWithValue("@State", CInt(state))
            Using reader = cmd.ExecuteReader
                While reader.Read
                    result.Add(CInt(reader("ID")))
                End While
            End Using
        End Using
        Return result
    End Function

    Public Shared Function GetStreamType(connStr As String, logId As Integer) As LoggingAudioFormat.StreamType
        Dim value = Scalar(connStr, "USE MyriadLogging;SELECT [StreamType] FROM [Log] WHERE [ID] = @ID", "@ID", logId)
        If value Is Nothing OrElse IsDBNull(value) Then Return LoggingAudioFormat.StreamType.Soundcard
        Return CType(CInt(value), LoggingAudioFormat.StreamType)
    End Function

    ''' <summary>
    ''' Adds the [Segment] row of a recorded file, with its paths below the log's root directory.
    ''' Throws when it fails.
    ''' </summary>
    Public Shared Sub InsertNewSegment(connStr As String, stream As Stream, filename As String, previewFilename As String, startTimeUtc As Date, endTimeUtc As Date)
        Scalar(connStr, "USE MyriadLogging;INSERT INTO [Segment] ([LogID], [Filename], [PreviewFilename], [StartTime], [EndTime], [Standardised], [Archived]) VALUES (@LogID, @Filename, @PreviewFilename, @StartTime, @EndTime, 0, 0)",
               "@LogID", stream.ID,
               "@Filename", If(RelativePathFromSegmentPath(stream.RootDirectory, filename), ""),
               "@PreviewFilename", If(RelativePathFromSegmentPath(stream.RootDirectory, previewFilename), ""),
               "@StartTime", startTimeUtc, "@EndTime", endTimeUtc)
    End Sub

    ''' <summary>
    ''' True when the event's description differs from that of the log's latest event of the same
    ''' type and subtype, or there is none.
    ''' </summary>
    Public Shared Function LogMetadataHasChanged(connStr As String, ev As [Event]) As Boolean
        Dim latest = Scalar(connStr, "USE MyriadLogging;SELECT TOP 1 [Description] FROM [Events] WHERE [LogId] = @LogId AND [Type] = @Type AND [SubType] = @SubType ORDER BY [ID] DESC",
                            "@LogId", ev.LogId, "@Type", CInt(ev.Type), "@SubType", CInt(ev.SubType))
        If latest Is Nothing OrElse IsDBNull(latest) Then Return True
        Return latest.ToString <> ev.Description
    End Function

    ''' <summary>
    ''' The stream's metadata (Key='value'; pairs, or plain text taken as StreamTitle) laid out by the
    ''' log's [MetadataFormat], in which %Key% stands for a value; without a format it is the
    ''' StreamTitle. found tells whether any text came out.
    ''' </summary>
    Public Shared Function GetFormattedMetadata(connStr As String, logId As Integer, raw As String, ByRef found As Boolean) As String
        Dim fields As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each m As Match In Regex.Matches(If(raw, ""), "(\w+)='(.*?)';")
            fields(m.Groups(1).Value) = m.Groups(2).Value
        Next
        If fields.Count = 0 Then fields("StreamTitle") = If(raw, "").Trim

        Dim format = Scalar(connStr, "USE MyriadLogging;SELECT [MetadataFormat] FROM [Log] WHERE [ID] = @ID", "@ID", logId)
        Dim result As String
        If format Is Nothing OrElse IsDBNull(format) OrElse format.ToString.Trim = "" Then
            result = If(fields.ContainsKey("StreamTitle"), fields("StreamTitle"), String.Join(" ", fields.Values))
        Else
            result = Regex.Replace(format.ToString, "%(\w+)%", Function(m) If(fields.ContainsKey(m.Groups(1).Value), fields(m.Groups(1).Value), ""))
        End If
        result = result.Trim
        found = result <> ""
        Return result
    End Function

End Class
