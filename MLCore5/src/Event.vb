' Records logger events as rows of an Events table in a SQL Server logging database, and keeps
' each row's identity in the object. An instance holds the row's fields and a connection string.
' Insert writes a whole row, start and optional end, in one step. WriteStart writes only the start
' and stores the new identity in EventId, so that a later WriteEnd can fill in that row's end
' time. The shared WriteAllEndTimes closes every still-open event of one log at once, and each
' database method opens its own connection and logs failures instead of throwing them.
Option Explicit On
Option Strict On

Imports System.Data.SqlClient
Imports System.Diagnostics.CodeAnalysis

Public Class [Event]

    ''' <summary>
    ''' Saved in the Type column as its integer value. Aliases share numbers, so Audio and
    ''' MetaDataChange both store 1 and can't be told apart once saved, and the debug text may show
    ''' any name that shares the value.
    ''' </summary>
    Public Enum EventTypeEnum
        None = 0
        Metadata = 1
        Silence = 2
        Hardware = 4
        ' Names other parts use for the types above.
        Audio = Metadata
        MetaDataChange = Metadata
        SourceChange = Hardware
    End Enum

    ''' <summary>
    ''' Saved in the SubType column as its integer value. As with the types, aliases such as
    ''' DABCaptured and DABTextUpdated both store 1.
    ''' </summary>
    Public Enum EventSubTypeEnum
        None = 0
        DAB = 1
        Twitter = 2
        AudioStream = 4
        NowPlaying = 5
        ' Names other parts use for the subtypes above.
        DABTextUpdated = DAB
        DABCaptured = DAB
        MetadataTweetCaptured = Twitter
        Metadata = AudioStream
        CapturedLogicallyPlayingStream = AudioStream
        NowPlayingMetadata = NowPlaying
    End Enum

    ''' <summary>
    ''' Events.Source for events the logger captures itself; a hardware event holds the HardwareSubs
    ''' ID of its line instead.
    ''' </summary>
    Public Enum EventSourceEnum
        MediaLogger = 0
    End Enum


    ''' <summary>
    ''' Groups the events of one log, and WriteAllEndTimes selects rows by this value.
    ''' </summary>
    Public Property LogId() As Integer
    ''' <summary>
    ''' Stays 0 until Insert or WriteStart reads back the new row's identity, and WriteEnd does
    ''' nothing while it is 0 or less.
    ''' </summary>
    Public Property EventId() As Long
    Public Property Type() As EventTypeEnum
    Public Property SubType() As EventSubTypeEnum
    Public Property StartTimeUTC() As DateTime
    ''' <summary>
    ''' Nothing means the event is still open, and Insert then writes NULL, which is the state
    ''' WriteAllEndTimes looks for.
    ''' </summary>
    Public Property EndTimeUTC() As DateTime?
    Public Property Source() As Integer
    Public Property Description() As String
    Public Property Title() As String
    Public Property Artist() As String

    Private mConnStr As String = ""

    ''' <summary>
    ''' Description starts as an empty string, so Insert refuses to write the event until a caller
    ''' sets a non-blank description.
    ''' </summary>
    Public Sub New(connStr As String)
        mConnStr = connStr

        Description = ""
    End Sub

    ''' <summary>
    ''' Maps a subtype to display text, and aliases get their base name's text, so DABCaptured gives
    ''' "DAB". None and any number not listed give an empty string.
    ''' </summary>
    Public Shared Function DescriptionFromSubType(subType As EventSubTypeEnum) As String
        Dim strResult As String = ""

        Select Case subType
            Case EventSubTypeEnum.DAB
                strResult = "DAB"
            Case EventSubTypeEnum.Twitter
                strResult = "Twitter"
            Case EventSubTypeEnum.AudioStream      'aka Internet Stream
                strResult = "Internet Stream"
            Case EventSubTypeEnum.NowPlaying
                strResult = "Now Playing"
            Case EventSubTypeEnum.None
                'Excluded, eg Station Load
        End Select

        Return strResult
    End Function

    'ID 6219 Based on Log ID, store and return the Event ID of the inserted record, save it in EventID
    Public Function Insert() As Boolean

        Const THIS_METHOD_NAME As String = "Event.Insert"
        ___BRDebug.EnterMethod(DebugMode.Normal)

        Dim blnResult As Boolean = False

        ' A description of only spaces counts as empty, and the method then returns False without
        ' touching the database.
        If (Description.Trim.Length = 0) Then
            ___BRDebug.ExitMethod(DebugMode.Unexpected, "Not inserting event: Event Description is empty")
        Else
            Try

                ' Each call opens and disposes its own connection, so events share no connection
                ' state.
                Using sqlConn As New SqlClient.SqlConnection(mConnStr)
                    sqlConn.Open()

                    ' The batch switches to the logging database, inserts the row, then selects
                    ' SCOPE_IDENTITY(), and ExecuteScalar returns the first value, the new row's
                    ' identity.
                    Using sqlComm As New SqlCommand(<Command>
                              USE <%= "MyriadLogging" %>;
                              INSERT INTO [Events] (LogId,Description,Title,Artist,Type,SubType,Source,StartTime, EndTime) VALUES (@LogId,@Description,@Title,@Artist,@Type,@SubType,@Source,@StartTime, @EndTime)
                              SELECT SCOPE_IDENTITY() AS NEWID FROM [Events]
                          </Command>.Value, sqlConn)


                        With sqlComm.Parameters
                            .Add(New SqlParameter("@LogId", LogId))
                            ' Longer descriptions are cut to 255 characters, so a 300-character
                            ' text stores only its first 255.
                            .Add(New SqlParameter("@Description", Left(Description, 255)))
                            ' A Nothing title or artist becomes a database NULL, while an empty
                            ' string is stored as an empty string.
                            If Title Is Nothing Then .Add(New SqlParameter("@Title", DBNull.Value)) Else .Add(New SqlParameter("@Title", Title))
                            If Artist Is Nothing Then .Add(New SqlParameter("@Artist", DBNull.Value)) Else .Add(New SqlParameter("@Artist", Artist))
                            ' CInt is needed under Option Strict to pass the enum's integer value.
                            .Add(New SqlParameter("@Type", CInt(Type)))
                            .Add(New SqlParameter("@SubType", CInt(SubType)))
                            .Add(New SqlParameter("@Source", Source))
                            .Add(New SqlParameter("@StartTime", StartTimeUTC))
                            ' A missing end time is written as NULL, which leaves the event open
                            ' for WriteEnd or WriteAllEndTimes.
                            If EndTimeUTC Is Nothing Then .Add(New SqlParameter("@EndTime", DBNull.Value)) Else .Add(New SqlParameter("@EndTime", EndTimeUTC))
                        End With

                        '' Get our new ID
                        EventId = CLng(sqlComm.ExecuteScalar())
                    End Using

                End Using

                ' Reached only after the insert and ID read succeed, so any exception leaves the
                ' result False.
                blnResult = True

                ___BRDebug.Append($"Inserted event: Event ID:{EventId} LogID:{LogId} Description:{Description} Type:{Type } Subtype:{SubType } Source:{Source } Start:{ToFixedFormat(StartTimeUTC, DateFormatEnum.dfYYYYMMDDHHMMSSFFF)} End:{If(EndTimeUTC.HasValue, ToFixedFormat(EndTimeUTC.Value, DateFormatEnum.dfYYYYMMDDHHMMSSFFF), "")}",
                                  DebugMode.Normal, DebugIndent.None)


            Catch ex As Exception
                ' The exception is logged and not rethrown, so on failure EventId keeps its
                ' earlier value.
                ___BRDebug.Append("Error inserting event: " & ex.Message, DebugMode.Normal, DebugIndent.None)
            End Try
            ___BRDebug.ExitMethod(DebugMode.Normal)
        End If

        Return blnResult
    End Function

    ''' <summary>
    ''' Writes an open event with no EndTime column given and stores the new identity in EventId for
    ''' WriteEnd. Unlike Insert, it doesn't check or shorten Description and returns nothing, so
    ''' callers detect failure only through EventId.
    ''' </summary>
    Public Sub WriteStart()

        Const THIS_METHOD_NAME As String = "Event.WriteStart"
        ___BRDebug.EnterMethod(DebugMode.Normal)

        Try

            Using sqlConn As New SqlClient.SqlConnection(mConnStr)
                sqlConn.Open()

                Using sqlComm As New SqlCommand(<Command>
                              USE <%= "MyriadLogging" %>;
                              INSERT INTO [Events] (LogId,Description,Title,Artist,Type,SubType,Source,StartTime) VALUES (@LogId,@Description,@Title,@Artist,@Type,@SubType,@Source,@StartTime)
                              SELECT SCOPE_IDENTITY() AS NEWID FROM [Events]
                          </Command>.Value, sqlConn)


                    With sqlComm.Parameters
                        .Add(New SqlParameter("@LogId", LogId))
                        .Add(New SqlParameter("@Description", Description))
                        If Title Is Nothing Then .Add(New SqlParameter("@Title", DBNull.Value)) Else .Add(New SqlParameter("@Title", Title))
                        If Artist Is Nothing Then .Add(New SqlParameter("@Artist", DBNull.Value)) Else .Add(New SqlParameter("@Artist", Artist))
                        .Add(New SqlParameter("@Type", CInt(Type)))
                        .Add(New SqlParameter("@SubType", CInt(SubType)))
                        .Add(New SqlParameter("@Source", Source))
                        .Add(New SqlParameter("@StartTime", StartTimeUTC))
                    End With

                    '' Get our new ID
                    EventId = CLng(sqlComm.ExecuteScalar())
                End Using

            End Using

            ___BRDebug.Append($"Written event start: Event ID:{EventId} LogID:{LogId} Description:{Description} Type:{Type } Subtype:{SubType } Source:{Source } Start:{ToFixedFormat(StartTimeUTC, DateFormatEnum.dfYYYYMMDDHHMMSSFFF)} End:{If(EndTimeUTC.HasValue, ToFixedFormat(EndTimeUTC.Value, DateFormatEnum.dfYYYYMMDDHHMMSSFFF), "")}",
                                  DebugMode.Normal, DebugIndent.None)

        Catch ex As Exception
            ___BRDebug.Append("Error inserting event: " & ex.Message, DebugMode.Normal, DebugIndent.None)
        End Try
        ___BRDebug.ExitMethod(DebugMode.Normal)
    End Sub

    ''' <summary>
    ''' Requires an EventId from WriteStart or Insert; otherwise nothing runs and nothing is logged.
    ''' The end time is kept in EndTimeUTC before the update, so the object holds it even if the
    ''' database write fails.
    ''' </summary>
    Public Sub WriteEnd(ByRef dtEndTimeUTC As DateTime)

        If EventId > 0 Then
            EndTimeUTC = dtEndTimeUTC

            Const THIS_METHOD_NAME As String = "Event.WriteEnd"
            ___BRDebug.EnterMethod(DebugMode.Normal)

            Try

                Using sqlConn As New SqlClient.SqlConnection(mConnStr)
                    sqlConn.Open()

                    ' Updates the single row matched by its identity, setting its end time even if
                    ' one was already stored.
                    Using sqlComm As New SqlCommand(<Command>
                              USE <%= "MyriadLogging" %>;
                              UPDATE [Events] SET [EndTime] = @EndTime WHERE [ID] = @ID
                          </Command>.Value, sqlConn)

                        With sqlComm.Parameters
                            .Add(New SqlParameter("@ID", EventId))
                            .Add(New SqlParameter("@EndTime", EndTimeUTC))
                        End With

                        sqlComm.ExecuteNonQuery()
                    End Using

                End Using

                ___BRDebug.Append($"Written event end: Event ID:{EventId} LogID:{LogId} Description:{Description} Type:{Type } Subtype:{SubType } Source:{Source } Start:{ToFixedFormat(StartTimeUTC, DateFormatEnum.dfYYYYMMDDHHMMSSFFF)} End:{ToFixedFormat(EndTimeUTC.Value, DateFormatEnum.dfYYYYMMDDHHMMSSFFF)}",
                                  DebugMode.Normal, DebugIndent.None)
            Catch ex As Exception
                ' Failure is logged with the event ID and not rethrown.
                ___BRDebug.Append("Error writing end time for event ID " & EventId & " : " & ex.Message, DebugMode.Normal, DebugIndent.None)
            End Try
            ___BRDebug.ExitMethod(DebugMode.Normal)
        End If
    End Sub

    ''' <summary>
    ''' Needs no instance, taking the connection string directly. It sets the end time only on rows
    ''' of this log whose EndTime is NULL. For example, if log 7 has three events and one is already
    ''' closed, only the other two get dtEndTimeUTC. The EndTimeUTC of Event objects in memory is
    ''' not changed.
    ''' </summary>
    Public Shared Sub WriteAllEndTimes(ByRef LogId As Integer,
                                       ByRef dtEndTimeUTC As DateTime, ByRef connStr As String)

        Const THIS_METHOD_NAME As String = "Event.WriteAllEndTimes"
        ___BRDebug.EnterMethod(DebugMode.Normal)

        Try

            Using sqlConn As New SqlClient.SqlConnection(connStr)
                sqlConn.Open()

                Using sqlComm As New SqlCommand(<Command>
                              USE <%= "MyriadLogging" %>;
                              UPDATE [Events] SET [EndTime] = @EndTime WHERE [LogId] = @LogId AND [EndTime] IS NULL
                          </Command>.Value, sqlConn)

                    With sqlComm.Parameters
                        .Add(New SqlParameter("@LogId", LogId))
                        .Add(New SqlParameter("@EndTime", dtEndTimeUTC))
                    End With

                    sqlComm.ExecuteNonQuery()
                End Using

            End Using

        Catch ex As Exception
            ' Errors are only logged, so callers can't tell whether any rows were closed.
            ___BRDebug.Append("Error writing all end times: " & ex.Message, DebugMode.Normal, DebugIndent.None)
        End Try
        ___BRDebug.ExitMethod(DebugMode.Normal)

    End Sub


End Class
