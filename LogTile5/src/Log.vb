' Implements a status tile control that checks one log's database on a background task and shows
' its health and the latest captured metadata. CheckLog drives the work: it reads the per-log
' feature flags through ReadLogConfiguration, decides a state from the newest segment and the
' log's requested state, and then assigns the State property, which recolours the tile. UI updates
' go back to the control's thread through Invoke or the synchronization context captured in the
' constructor, so the control has to be created on the UI thread. LogInfo must be set before
' CheckLog or Redraw runs, because both read the connection details and the log name from it.
Imports System.Data.SqlClient
Imports System.Threading
Imports GaldeLio.MLCore5

Public Class Log

	''' <summary>
	''' Health shown by the tile; CheckLog picks one value per check, and the State setter maps each
	''' value to panel and label colours.
	''' </summary>
	Public Enum StateEnum
		Ok
		LateFile
		[Exception]
		Stopped
		Deleted
	End Enum

	''' <summary>
	''' Feature flags that ReadLogConfiguration refills on every check; they decide which metadata
	''' label pairs are visible.
	''' </summary>
	Private mDABEnabled As Boolean
	Private mNowPlayingEnabled As Boolean
	Private mTwitterEnabled As Boolean
	Private mStreamEnabled As Boolean

	Private mState As StateEnum

	Private mLog As LogStateInfo

	Private mMetadataPositions(3) As Point

	''' <summary>
	''' Captured in the constructor on the UI thread so the background check can marshal label
	''' visibility changes back to it.
	''' </summary>
	Private mSyncContext As WindowsFormsSynchronizationContext

	Public Property State() As StateEnum
		Get
			Return mState
		End Get
		Set(ByVal value As StateEnum)
			mState = value

			' The setter is called from CheckLog's background task, and the controls may only be
			' touched on their creating thread, so the recolouring runs through Invoke.
			Me.Invoke(
				Sub()
					Dim OuterCol As Color
					Dim InnerCol As Color

					Select Case mState
						Case StateEnum.Ok
							OuterCol = Color.LimeGreen
							InnerCol = Color.Black
							lblError.Visible = False
						Case StateEnum.LateFile
							OuterCol = Color.Red
							InnerCol = Color.Black
							lblError.Visible = True
							lblError.BackColor = Color.Silver
						Case StateEnum.Exception
							OuterCol = Color.Black
							InnerCol = Color.Black
							lblError.Visible = True
							lblError.BackColor = Color.Yellow
						Case StateEnum.Stopped
							' This tooltip is later overwritten by CheckLog's final update, which
							' sets the panel tooltip to the check's StateDescription.
							tipMain.SetToolTip(pnlState, "Log is stopped")
							OuterCol = Color.DarkGray
							InnerCol = Color.DarkGray
							lblError.Visible = True
							lblError.BackColor = Color.Silver
						Case StateEnum.Deleted
							tipMain.SetToolTip(pnlState, "Log does not exist")
							InnerCol = Color.LightGray
							OuterCol = Color.LightGray
							lblError.Visible = True
							lblError.BackColor = Color.Silver
					End Select

					pnlState.BackColor = OuterCol

					lblLogName.ForeColor = InnerCol
					lblLastFileDesc.ForeColor = InnerCol
					lblLastFile.ForeColor = InnerCol
					lblNowPlayingDesc.ForeColor = InnerCol
					lblNowPlaying.ForeColor = InnerCol
					lblDABDesc.ForeColor = InnerCol
					lblDAB.ForeColor = InnerCol
					lblStreamDesc.ForeColor = InnerCol
					lblStream.ForeColor = InnerCol
					lblTwitterDesc.ForeColor = InnerCol
					lblTwitter.ForeColor = InnerCol


				End Sub)
		End Set
	End Property

	Public Property LogInfo As LogStateInfo
		Get
			Return mLog
		End Get
		Set(value As LogStateInfo)
			mLog = value

			' Unlike the other updates, this touches the label directly, so LogInfo must be
			' assigned on the UI thread.
			lblLogName.Text = mLog.Log.LogName
		End Set
	End Property

	''' <summary>
	''' Runs on the background task at the start of each check and reads four LogSettings rows for
	''' this log on a separate connection from the main check.
	''' </summary>
	Private Sub ReadLogConfiguration()
		EnterMethod()

		' Work out what we should be monitoring
		mDABEnabled = False
		mTwitterEnabled = False
		mNowPlayingEnabled = False
		mStreamEnabled = False

		Try
			' A 5-second connect timeout, instead of the 15-second default, keeps an unreachable
			' server from stalling the tile for long.
			Dim ConnectionString As New SqlConnectionStringBuilder(mLog.Log.SQLConnection)
			ConnectionString.ConnectTimeout = 5


			Using DBConnection As New SqlConnection(ConnectionString.ToString)
				DBConnection.Open()

				Using TestCommand As New SqlCommand("SELECT [Value] FROM [LogSettings] WHERE LogId = @LogId AND [Name] = 'MetadataCapture.Enabled'", DBConnection)
					TestCommand.Parameters.AddWithValue("@LogId", mLog.Log.DatabaseID)
					Using Reader As SqlDataReader = TestCommand.ExecuteReader

						If Reader.Read Then
							' Val reads the leading number of the stored text, so "1" enables the
							' feature while "0" or non-numeric text gives 0 and disables it.
							mStreamEnabled = Not (Val(Reader("Value")) = 0)
						End If

					End Using
				End Using


				Using TestCommand As New SqlCommand("SELECT [Value] FROM [LogSettings] WHERE LogId = @LogId AND [Name] = 'DAB.Enabled'", DBConnection)
					TestCommand.Parameters.AddWithValue("@LogId", mLog.Log.DatabaseID)
					Using Reader As SqlDataReader = TestCommand.ExecuteReader

						If Reader.Read Then
							mDABEnabled = Not (Val(Reader("Value")) = 0)
						End If

					End Using
				End Using

				Using TestCommand As New SqlCommand("SELECT [Value] FROM [LogSettings] WHERE LogId = @LogId AND [Name] = 'NowPlayingMetadata.Enabled'", DBConnection)
					TestCommand.Parameters.AddWithValue("@LogId", mLog.Log.DatabaseID)
					Using Reader As SqlDataReader = TestCommand.ExecuteReader

						If Reader.Read Then
							mNowPlayingEnabled = Not (Val(Reader("Value")) = 0)
						End If

					End Using
				End Using

				Using TestCommand As New SqlCommand("SELECT [Value] FROM [LogSettings] WHERE LogId = @LogId AND [Name] = 'MetadataCapture.CaptureTweets'", DBConnection)
					TestCommand.Parameters.AddWithValue("@LogId", mLog.Log.DatabaseID)
					Using Reader As SqlDataReader = TestCommand.ExecuteReader

						If Reader.Read Then
							mTwitterEnabled = Not (Val(Reader("Value")) = 0)
						End If

					End Using
				End Using
			End Using
		Catch ex As Exception

		End Try

		' Send is synchronous, so the background task waits here until the label visibility
		' matches the flags just read.
		mSyncContext.Send(
			Sub()
				lblDABDesc.Visible = mDABEnabled
				lblDAB.Visible = mDABEnabled

				lblNowPlayingDesc.Visible = mNowPlayingEnabled
				lblNowPlaying.Visible = mNowPlayingEnabled

				lblStream.Visible = mStreamEnabled
				lblStreamDesc.Visible = mStreamEnabled

				lblTwitter.Visible = mTwitterEnabled
				lblTwitterDesc.Visible = mTwitterEnabled

			End Sub, Nothing)


		ExitMethod()
	End Sub

	Sub New()

		' This call is required by the designer.
		InitializeComponent()
		' Double buffering with user painting keeps the tile from flickering when it is repainted
		' or resized.
		SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)

		' Add any initialization after the InitializeComponent() call.
		lblLogName.Text = ""

		mMetadataPositions(0) = New Point(28, 25)
		mMetadataPositions(1) = New Point(28, 38)
		mMetadataPositions(2) = New Point(ClientRectangle.Width / 2, 25)
		mMetadataPositions(3) = New Point(ClientRectangle.Width / 2, 38)

		lblDAB.Text = ""
		lblStream.Text = ""
		lblTwitter.Text = ""
		lblNowPlaying.Text = ""

		lblDABDesc.Visible = False
		lblNowPlayingDesc.Visible = False
		lblTwitterDesc.Visible = False
		lblStreamDesc.Visible = False

		' Assumes the constructor runs on the UI thread; on any other thread Current would not be
		' a Windows Forms context.
		mSyncContext = SynchronizationContext.Current

	End Sub

	''' <summary>
	''' Returns the running task so callers can await one check; the whole check, including the
	''' minimum display delay, runs off the UI thread.
	''' </summary>
	Public Function CheckLog() As Task
		EnterMethod()

		Return Task.Run(
			Sub()
				ReadLogConfiguration()

				Dim Timer As Stopwatch
				Timer = New Stopwatch
				Timer.Start()

				' A blue "?" marks the tile as checking until the final Invoke clears it.
				Invoke(
					Sub()
						lblChecking.BackColor = Color.CornflowerBlue
						lblChecking.Text = "?"
					End Sub)

				' Defaults for a healthy log; later steps override them, and the exception handler
				' overrides all of them.
				Dim LastLogTime As String = "--:--"
				Dim StateDescription As String = "OK"
				Dim State As StateEnum = StateEnum.Ok

				Try
					Dim ConnectionString As New SqlConnectionStringBuilder(mLog.Log.SQLConnection)
					ConnectionString.ConnectTimeout = 5

					Using DBConnection As New SqlConnection(ConnectionString.ToString)
						Dim Version As Single
						DBConnection.Open()
						Version = ReadDatabaseVersion(DBConnection)

						Using Command As New SqlCommand("SELECT * FROM [Segment] WHERE LogId=@LogId ORDER BY [EndTime] DESC", DBConnection)
							Command.Parameters.AddWithValue("@LogId", mLog.Log.DatabaseID)
							Using Reader As SqlDataReader = Command.ExecuteReader
								If Reader.Read Then
									' ToLocalTime treats a value with unspecified kind, as read
									' from SQL Server, as UTC before converting it.
									Dim LastSegmentTime As Date = CDate(Reader("EndTime")).ToLocalTime

									' Example: a last segment ending at 10:00 is late at 10:03
									' because 10:02 is earlier than the current time, but at
									' 10:01:30 it is still OK; either way lblLastFile shows
									' "10:00".
									If (LastSegmentTime + TimeSpan.FromMinutes(2)) < Now Then
										State = StateEnum.LateFile
										StateDescription = String.Format("The last recorded file was at {0} {1}", LastSegmentTime.ToShortDateString, LastSegmentTime.ToShortTimeString)
										LastLogTime = LastSegmentTime.ToString("HH:mm")
									Else
										' Not late, OK
										State = StateEnum.Ok
										LastLogTime = LastSegmentTime.ToString("HH:mm")
									End If
								Else
									' With no segment rows for this log, it is treated as removed,
									' and lblLastFile keeps "--:--".
									State = StateEnum.Deleted
									StateDescription = "Log does not exist in the database."
								End If
							End Using
						End Using

						' The event and requested-state queries run inside Invoke on the UI thread
						' but reuse the connection opened on this task; Invoke blocks until they
						' finish, so the connection is still open, and the lambda updates the
						' captured State and StateDescription locals used after it.
						Invoke(
							Sub()
								Using Command As New SqlCommand("SELECT TOP 1 [Description] FROM [Events] WHERE LogId=@LogId AND [SubType]=" & CInt(EventSubTypeEnum.CapturedLogicallyPlayingStream) & " ORDER BY [StartTime] DESC", DBConnection)
									Command.Parameters.AddWithValue("@LogId", mLog.Log.DatabaseID)
									Using Reader As SqlDataReader = Command.ExecuteReader
										If Reader.Read Then
											lblStream.Text = Reader("Description") & ""
										Else
											lblStream.Text = "--"
										End If

										tipMain.SetToolTip(lblStream, lblStream.Text)
									End Using
								End Using

								Using Command As New SqlCommand(" SELECT TOP 1 [Description] FROM [Events] WHERE LogId=@LogId AND [SubType]=" & CInt(EventSubTypeEnum.DABCaptured) & " ORDER BY [StartTime] DESC", DBConnection)
									Command.Parameters.AddWithValue("@LogId", mLog.Log.DatabaseID)
									Using Reader As SqlDataReader = Command.ExecuteReader
										If Reader.Read Then
											lblDAB.Text = Reader("Description") & ""
										Else
											lblDAB.Text = "--"
										End If

										tipMain.SetToolTip(lblDAB, lblDAB.Text)
									End Using
								End Using

								Dim SQL As String
								' Only schema version 5.64 and later has the Title and Artist
								' columns, so the query and the reading below both branch on the
								' version.
								If Version >= 5.64F Then
									SQL = " SELECT TOP 1 [Description],[Title],[Artist] FROM [Events] WHERE LogId=@LogId AND [SubType]=" & CInt(EventSubTypeEnum.NowPlayingMetadata) & " ORDER BY [StartTime] DESC"
								Else
									SQL = " SELECT TOP 1 [Description] FROM [Events] WHERE LogId=@LogId AND [SubType]=" & CInt(EventSubTypeEnum.NowPlayingMetadata) & " ORDER BY [StartTime] DESC"
								End If
								Using Command As New SqlCommand(SQL, DBConnection)
									Command.Parameters.AddWithValue("@LogId", mLog.Log.DatabaseID)
									Using Reader As SqlDataReader = Command.ExecuteReader
										If Reader.Read Then
											If Version >= 5.64F Then
												' Uses "Title by Artist" only when both are
												' non-empty (NULL counts as empty). Otherwise it
												' falls back to Description.
												If (Reader("Title") & "") > "" AndAlso (Reader("Artist") & "") > "" Then
													lblNowPlaying.Text = $"{Reader("Title")} by {Reader("Artist")}"
												Else
													lblNowPlaying.Text = Reader("Description") & ""
												End If
											Else
												lblNowPlaying.Text = Reader("Description") & ""
											End If
										Else
											lblNowPlaying.Text = "--"
										End If

										tipMain.SetToolTip(lblNowPlaying, lblNowPlaying.Text)
									End Using
								End Using

								Using Command As New SqlCommand(" SELECT TOP 1 [Description] FROM [Events] WHERE LogId=@LogId AND [SubType]=" & CInt(EventSubTypeEnum.MetadataTweetCaptured) & " ORDER BY [StartTime] DESC", DBConnection)
									Command.Parameters.AddWithValue("@LogId", mLog.Log.DatabaseID)
									Using Reader As SqlDataReader = Command.ExecuteReader
										If Reader.Read Then
											lblTwitter.Text = Reader("Description") & ""
										Else
											lblTwitter.Text = "--"
										End If

										tipMain.SetToolTip(lblTwitter, lblTwitter.Text)
									End Using
								End Using

								Using Command As New SqlCommand("SELECT [RequestedState] FROM [Log] WHERE ID = @LogId", DBConnection)
									Command.Parameters.AddWithValue("@LogId", mLog.Log.DatabaseID)
									Using Reader As SqlDataReader = Command.ExecuteReader
										If Reader.Read Then
											Dim dbRequestedState As Double = Val(Reader("requestedstate"))
											' The requested state set in the database takes
											' priority over the segment-based result: 0 makes the
											' log Stopped and 2 makes it Deleted, while 1 keeps
											' the late-file or OK verdict.
											Select Case dbRequestedState
												Case 1
													' Leave as is. Any errors from having no recently recorded log are valid.
												Case 0
													' Log has been halted.
													State = StateEnum.Stopped
													StateDescription = "Log is stopped"
												Case 2
													' If the log has been deleted, we can't check.
													State = StateEnum.Deleted
											End Select
										Else
											' A missing Log row means the log no longer exists,
											' whatever the segment check found.
											State = StateEnum.Deleted
										End If
									End Using
								End Using
							End Sub)

					End Using
				Catch ex As Exception
					' Any failure in connecting or querying, including one raised inside the
					' Invoke above, replaces the whole result with the Exception state.
					State = StateEnum.Exception
					StateDescription = " An exception occurred while attempting to read the Log: " & ex.Message
				End Try

				' Assigning the property runs its setter, which recolours the tile on the UI
				' thread.
				Me.State = State

				' Keeps the "?" indicator up for at least 100 ms, so even a very fast check is
				' visible to the user.
				Do Until Timer.ElapsedMilliseconds >= 100
					Threading.Thread.Sleep(50)
				Loop

				' Publishes the results in one pass: last file time, the tooltip and error text
				' with the state description, and the cleared checking indicator.
				Invoke(
					Sub()
						lblLastFile.Text = LastLogTime
						tipMain.SetToolTip(pnlState, StateDescription)
						lblError.Text = StateDescription

						lblChecking.Text = ""
						lblChecking.BackColor = Color.Silver


					End Sub)
			End Sub)

	End Function

	''' <summary>
	''' Refreshes the displayed name after the underlying log record changes, marshalled so it can
	''' be called from any thread.
	''' </summary>
	Public Sub Redraw()
		Invoke(
			Sub()
				lblLogName.Text = mLog.Log.LogName
			End Sub)
	End Sub

	Private Sub Log_Resize(sender As Object, e As EventArgs) Handles Me.Resize
		' Move the descriptions.
		On Error Resume Next

		' Splits the tile into two columns: on a 400-pixel-wide tile, the stream and Twitter
		' descriptions start at 200, and their value labels fill the rest of the width minus a
		' 4-pixel margin.
		lblStreamDesc.Left = Me.ClientRectangle.Width / 2
		lblStream.Left = lblStreamDesc.Left + lblStreamDesc.Width + 4
		lblStream.Width = Me.ClientRectangle.Width - lblStream.Left - 4

		lblTwitterDesc.Left = lblStreamDesc.Left
		lblTwitter.Left = lblTwitterDesc.Left + lblTwitterDesc.Width + 4
		lblTwitter.Width = Me.ClientRectangle.Width - lblTwitter.Left - 4

		' The left-column values stop 4 pixels short of the right column so they do not overlap.
		lblNowPlaying.Width = lblStreamDesc.Left - lblNowPlaying.Left - 4
		lblDAB.Width = lblTwitterDesc.Left - lblDAB.Left - 4

	End Sub

	''' <summary>
	''' Keeps the error tooltip in step with the label, so a long error message can still be read in
	''' full after it is clipped.
	''' </summary>
	Private Sub lblError_TextChanged(sender As Object, e As EventArgs) Handles lblError.TextChanged
		tipMain.SetToolTip(lblError, lblError.Text)
	End Sub
End Class
