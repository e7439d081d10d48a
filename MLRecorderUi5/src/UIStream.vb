' Loads a recording stream's configuration and saves it back to the logging database, with its
' hardware line subscriptions and extra settings. Load builds a fresh Stream from the database.
' Save opens one connection and writes the Log row (insert or update), then calls SaveHardware on
' that same connection, then writes the key/value settings through SQLDatabase.SetLogSettings.
' Each step needs the Log ID set by the one before it. Failures are reported through a Boolean
' result, with the message kept in LastError. The three Recording events let other code notify
' listeners of the recorder's state through the On… methods.
Imports System.Data.SqlClient
Imports System.Xml.Linq
Imports GaldeLio.Common5
Imports GaldeLio.MLCore5
Imports GaldeLio.HardwareServiceCore5

Public Class UIStream

	''' <summary>
	''' The stream being edited, shared by Load, Save and SaveHardware; it is Nothing after the
	''' parameterless constructor until Load or the other constructor sets it.
	''' </summary>
	Public mBaseStream As Stream
	''' <summary>
	''' Set to "" on success and to the failing message otherwise by Load, SaveHardware and Save;
	''' read through LastError.
	''' </summary>
	Private mLastError As String
	''' <summary>
	''' Read through the default GetSetting property; nothing in this class adds entries.
	''' </summary>
	Private mOtherSettings As New Dictionary(Of String, Object)

	''' <summary>
	''' Raised only by OnRecordingStarted, OnRecordingStopped and OnRecordingUnknown, always with
	''' this instance as sender and EventArgs.Empty.
	''' </summary>
	Public Event RecordingStarted(ByVal sender As Object, ByVal e As EventArgs)
	Public Event RecordingStopped(ByVal sender As Object, ByVal e As EventArgs)
	Public Event RecordingUnknown(ByVal sender As Object, ByVal e As EventArgs)

	Public ReadOnly Property BaseStream() As Stream
		Get
			Return mBaseStream
		End Get
	End Property

	''' <summary>
	''' Replaces any current stream with a new Stream loaded by ID, so a failed load still leaves
	''' mBaseStream pointing at the new, unloaded object.
	''' </summary>
	Public Function Load(ByRef ConnStr As String, ByRef ID As Integer) As Boolean
		EnterMethod()
		mBaseStream = New Stream
		' On failure the Stream's own LastError is copied so callers only need to read this
		' class's LastError.
		If mBaseStream.Load(ConnStr, ID, True, True, True) Then
			mLastError = ""
			Load = True
		Else
			mLastError = mBaseStream.LastError
			Load = False
		End If
		ExitMethod()
	End Function

	''' <summary>
	''' As the Default property, uiStream("Name") returns the stored object, or Nothing for an
	''' unknown name rather than throwing.
	''' </summary>
	Default Public ReadOnly Property GetSetting(ByVal Name As String) As Object
		Get
			If mOtherSettings.ContainsKey(Name) Then
				Dim val As Object = Nothing
				If mOtherSettings.TryGetValue(Name, val) Then
					Return val
				Else
					Return Nothing
				End If
			Else
				Return Nothing
			End If
		End Get
	End Property

	''' <summary>
	''' Syncs the HardwareSubs rows for one Log with the subscriptions in hw, then deletes rows and
	''' events for subscriptions no longer present; returns False and sets mLastError on any error,
	''' apart from a failed event delete, which is only logged.
	''' </summary>
	Private Function SaveHardware(ByRef conn As SqlConnection, ByRef LogID As Integer, ByRef hw As Connections) As Boolean
		EnterMethod()
		Try
			' Collects the database ID of every subscription kept, new or existing, for the NOT IN
			' deletes below.
			Dim ConnIDs As New List(Of Integer)
			For Each hwConn In hw.Connections
				For Each clientLineSubscription In hwConn.LineConnections
					' If Tag is not a HardwareLineUiInfo, uiInfo is Nothing and the reads of
					' CaptureEnabled below throw, which ends the whole save through the outer
					' Catch.
					Dim uiInfo = TryCast(clientLineSubscription.Tag, SQLDatabase.HardwareLineUiInfo)
					' A Reference of 0 marks a subscription never written; any other value is
					' taken as the ID of an existing HardwareSubs row.
					If clientLineSubscription.Reference = 0 Then
						'This is a new Line
						Append("Saving new hardware", DebugMode.Normal, DebugIndent.None)
						Using com As New SqlCommand("USE MyriadLogging;INSERT INTO [HardwareSubs] (LogId,RemoteDeviceName,RemoteDeviceIndex,RemoteLineName,RemoteLineIndex,ServerID,LocalLineName,LocalColour,CaptureEnabled,DisplayEnabled,DisplayIndex) VALUES (@LogId,@RemoteDeviceName,@RemoteDeviceIndex,@RemoteLineName,@RemoteLineIndex,@ServerID,@LocalLineName,@LocalColour, @CaptureEnabled, @DisplayEnabled, @DisplayIndex)", conn)
							Dim params = com.Parameters
							params.Add(New SqlParameter("@LogId", LogID))
							params.Add(New SqlParameter("@RemoteDeviceName", clientLineSubscription.DeviceName))
							params.Add(New SqlParameter("@RemoteDeviceIndex", clientLineSubscription.ServerDeviceIndex))
							params.Add(New SqlParameter("@RemoteLineName", clientLineSubscription.RemoteName))
							params.Add(New SqlParameter("@RemoteLineIndex", clientLineSubscription.DeviceLineIndex))
							params.Add(New SqlParameter("@ServerID", hwConn.Server.Reference))
							params.Add(New SqlParameter("@LocalLineName", clientLineSubscription.LocalName))
							params.Add(New SqlParameter("@LocalColour", clientLineSubscription.Colour.ToArgb))
							params.Add(New SqlParameter("@CaptureEnabled", uiInfo.CaptureEnabled))
							params.Add(New SqlParameter("@DisplayEnabled", uiInfo.DisplayInPlaybackEnabled))
							params.Add(New SqlParameter("@DisplayIndex", uiInfo.DisplayIndex))

							Append("Inserting hardware subscription", DebugMode.Normal, DebugIndent.None)
							com.ExecuteNonQuery()
							' The same command object is reused to read the identity value created
							' by the insert on this connection, and it is written back to
							' Reference so the next save takes the update branch.
							com.CommandText = "SELECT @@IDENTITY AS NEWID FROM [HardwareSubs]"
							Append("Acquiring subscription ID", DebugMode.Normal, DebugIndent.None)
							Using rs As SqlDataReader = com.ExecuteReader
								If rs.Read Then clientLineSubscription.Reference = Val(rs("NEWID"))
							End Using
						End Using
					Else
						Append("Updating existing hardware", DebugMode.Normal, DebugIndent.None)
						Using da As New SqlDataAdapter
							' Loads the existing row by its ID; if no row matches, Rows(0) below
							' throws and the save returns False.
							Using cmd As New SqlCommand("SELECT * FROM [HardwareSubs] WHERE ID = " & clientLineSubscription.Reference, conn)
								da.SelectCommand = cmd
								Dim updateSql = "UPDATE [HardwareSubs] SET RemoteDeviceName = @RemoteDeviceName,RemoteDeviceIndex = @RemoteDeviceIndex,RemoteLineIndex = @RemoteLineIndex,RemoteLineName = @RemoteLineName,LocalLineName = @LocalLineName,LocalColour = @LocalColour,CaptureEnabled = @CaptureEnabled,DisplayEnabled = @DisplayEnabled,DisplayIndex = @DisplayIndex WHERE ID = @ID"
								Using cb As New SqlCommand(updateSql, conn)
									da.UpdateCommand = cb
									Dim params = da.UpdateCommand.Parameters
									params.Add("@RemoteDeviceName", SqlDbType.NVarChar, 50, "RemoteDeviceName")
									params.Add("@RemoteDeviceIndex", SqlDbType.Int, 0, "RemoteDeviceIndex")
									params.Add("@RemoteLineName", SqlDbType.NVarChar, 50, "RemoteLineName")
									params.Add("@RemoteLineIndex", SqlDbType.Int, 0, "RemoteLineIndex")
									params.Add("@LocalLineName", SqlDbType.NVarChar, 50, "LocalLineName")
									params.Add("@LocalColour", SqlDbType.Int, 0, "LocalColour")
									params.Add("@CaptureEnabled", SqlDbType.Int, 0, "CaptureEnabled")
									params.Add("@DisplayEnabled", SqlDbType.Int, 0, "DisplayEnabled")
									params.Add("@DisplayIndex", SqlDbType.Int, 0, "DisplayIndex")
									' @ID reads the row's original ID version, so the WHERE clause
									' targets the row as it was loaded.
									Dim pkP As SqlParameter = da.UpdateCommand.Parameters.Add("@ID", SqlDbType.Int)
									pkP.SourceColumn = "ID"
									pkP.SourceVersion = DataRowVersion.Original
									Using dt As New DataTable
										da.Fill(dt)
										Dim row As DataRow = dt.Rows(0)
										row("RemoteDeviceName") = clientLineSubscription.DeviceName
										row("RemoteDeviceIndex") = clientLineSubscription.ServerDeviceIndex
										row("RemoteLineIndex") = clientLineSubscription.DeviceLineIndex
										row("RemoteLineName") = clientLineSubscription.RemoteName
										row("LocalLineName") = clientLineSubscription.LocalName
										row("LocalColour") = clientLineSubscription.Colour.ToArgb
										row("CaptureEnabled") = uiInfo.CaptureEnabled
										row("DisplayEnabled") = uiInfo.DisplayInPlaybackEnabled
										row("DisplayIndex") = uiInfo.DisplayIndex
										Append("Updating database", DebugMode.Normal, DebugIndent.None)
										' Editing the row marks it Modified, which is what makes
										' Update run the UpdateCommand for it.
										da.Update(New DataRow() {row})
									End Using
								End Using
							End Using
						End Using
					End If
					' Keep a list of connxions that are in the DB
					ConnIDs.Add(clientLineSubscription.Reference)
				Next
			Next
			Dim cmdTxt, cmdTxt2 As String
			' With kept IDs {12, 15} this builds "… ID NOT IN (12,15)": each ID is appended with a
			' comma, and the Substring trims the trailing comma before the closing bracket.
			If ConnIDs.Count Then
				' Events of type 4 for this log are matched to subscriptions through their Source
				' column, so they are pruned with the same ID list.
				cmdTxt2 = String.Format("USE {0};DELETE FROM [Events] WHERE [Type] = {1} AND LogID = {2} AND [Source] NOT IN (", "MyriadLogging", 4, LogID)
				cmdTxt = String.Format("USE {0};DELETE FROM [HardwareSubs] WHERE LogID = {1} AND ID NOT IN (", "MyriadLogging", LogID)
				For Each i In ConnIDs
					cmdTxt &= i & ","
					cmdTxt2 &= i & ","
				Next
				cmdTxt = cmdTxt.Substring(0, cmdTxt.Length - 1) & ")"
				cmdTxt2 = cmdTxt2.Substring(0, cmdTxt2.Length - 1) & ")"
			Else
				' With no subscriptions the NOT IN clause is dropped, because an empty "()" list
				' is not valid SQL; all rows and type 4 events for the log are removed.
				cmdTxt = String.Format("USE {0};DELETE FROM [HardwareSubs] WHERE LogID = {1}", "MyriadLogging", LogID)
				cmdTxt2 = String.Format("USE {0};DELETE FROM [Events] WHERE [Type] = {1} AND LogID = {2}", "MyriadLogging", 4, LogID)
			End If
			Using command As New SqlCommand(cmdTxt, conn)
				Append("Deleting old hardware subscriptions", DebugMode.Normal, DebugIndent.None)
				command.ExecuteNonQuery()
			End Using
			'Also remove any events against the deleted Lines(instead we may want to move them to another Line, but in the meantime...)
			Try
				' Runs in its own Try, so a failed event delete is logged but does not stop the
				' hardware save from reporting success.
				Using command As New SqlCommand(cmdTxt2, conn)
					Append("Deleting hardware events for deleted Lines", DebugMode.Normal, DebugIndent.None)
					command.ExecuteNonQuery()
				End Using
			Catch ex As Exception
				AppendException(DebugMode.Normal, ex)
			End Try

			' The stream only takes the new hardware set after every write and the subscription
			' delete have succeeded.
			mBaseStream.Hardware = hw
			SaveHardware = True
		Catch ex As Exception
			SaveHardware = False
			mLastError = ex.Message
			AppendException(DebugMode.Normal, ex)
		End Try
		ExitMethod()
	End Function

	''' <summary>
	''' Writes the Log row and then the hardware and settings; when IsNew is True the new ID is
	''' stored in mBaseStream.ID before the later steps use it.
	''' </summary>
	Public Function Save(ByRef ConnStr As String, ByRef IsNew As Boolean) As Boolean
		EnterMethod()
		Dim DT As DataTable = Nothing
		' Validate runs outside the Try, so an exception from it, or a Nothing mBaseStream,
		' reaches the caller instead of returning False.
		mBaseStream.Validate()
		mLastError = ""
		Try
			Using conn As New SqlConnection(ConnStr)
				conn.Open()
				If IsNew Then
					Append("Saving new stream", DebugMode.Normal, DebugIndent.None)
					Dim q As XElement = <Command>
							INSERT INTO [Log] ([Name],[GUID],[StreamType],[DeviceIDOrURL],[Channels],[AudioFrequency],[SharePath],
										[StandardiseAfterHours],[ArchiveAfterHours],[DeleteAfterHours],[RootDirectory],[RequestedState],
										[MetadataFormat])
							VALUES (@StreamName,@GUID,@StreamType,@DeviceIDOrURL,@AudioChannels,@AudioFrequency,@SharePath,
								@StandardiseAfterHours,@ArchiveAfterHours,@DeleteAfterHours,@RootDirectory,@RequestedState,
								@MetadataFormat)
						</Command>
					Using com As New SqlCommand(q.Value, conn)
						Dim params = com.Parameters
						params.AddWithValue("@StreamName", mBaseStream.Name)
						params.AddWithValue("@GUID", mBaseStream.GUID)
						params.AddWithValue("@StreamType", CInt(mBaseStream.StreamType))
						params.AddWithValue("@DeviceIDOrURL", mBaseStream.DeviceIDOrURL)
						params.AddWithValue("@AudioChannels", CInt(mBaseStream.AudioChannels))
						params.AddWithValue("@AudioFrequency", 0)
						params.AddWithValue("@SharePath", mBaseStream.ClientPath)
						params.AddWithValue("@StandardiseAfterHours", mBaseStream.StandardiseAfterHours)
						params.AddWithValue("@ArchiveAfterHours", mBaseStream.ArchiveAfterHours)
						params.AddWithValue("@DeleteAfterHours", mBaseStream.DeleteAfterHours)
						params.AddWithValue("@RootDirectory", mBaseStream.RootDirectory)
						params.AddWithValue("@RequestedState", 1)
						params.AddWithValue("@MetadataFormat", mBaseStream.MetadataFormat)
						Append("Inserting into database", DebugMode.Normal, DebugIndent.None)
						com.ExecuteNonQuery()
						' Reads the new Log identity on the same connection; the hardware and
						' settings writes below depend on mBaseStream.ID being set here.
						com.CommandText = "SELECT @@IDENTITY AS NEWID FROM [Log]"
						Append("Acquiring new ID", DebugMode.Normal, DebugIndent.None)
						Using rs = com.ExecuteReader
							If rs.Read Then mBaseStream.ID = Val(rs("NEWID"))
						End Using
					End Using
				Else
					Append("Updating existing Log", DebugMode.Normal, DebugIndent.None)
					Using da As New SqlDataAdapter
						' If the ID matches no Log row, DT.Rows(0) throws and Save returns False
						' with that message.
						da.SelectCommand = New SqlCommand("SELECT * FROM [Log] WHERE ID = " & mBaseStream.ID, conn)
						Dim txt As XElement = <Command>
													UPDATE [Log] SET Name = @StreamName,
												StreamType = @StreamType,
												DeviceIDOrURL = @DeviceIDOrURL,
												Channels = @AudioChannels,
												AudioFrequency = @AudioFrequency,
												StandardiseAfterHours = @StandardiseAfterHours,
												ArchiveAfterHours = @ArchiveAfterHours,
												DeleteAfterHours = @DeleteAfterHours,
												RootDirectory = @RootDirectory,
												RequestedState = @RequestedState,
												MetadataFormat = @MetadataFormat,
												SharePath = @SharePath 
												WHERE ID = @ID
													</Command>
						Using cb As New SqlCommand(txt.Value, conn)
							da.UpdateCommand = cb
							Dim params = da.UpdateCommand.Parameters
							params.AddWithValue("@StreamName", mBaseStream.Name)
							params.AddWithValue("@StreamType", CInt(mBaseStream.StreamType))
							params.AddWithValue("@DeviceIDOrURL", mBaseStream.DeviceIDOrURL)
							params.AddWithValue("@AudioChannels", CInt(mBaseStream.AudioChannels))
							params.AddWithValue("@AudioFrequency", 0)
							params.AddWithValue("@StandardiseAfterHours", mBaseStream.StandardiseAfterHours)
							params.AddWithValue("@ArchiveAfterHours", mBaseStream.ArchiveAfterHours)
							params.AddWithValue("@DeleteAfterHours", mBaseStream.DeleteAfterHours)
							params.AddWithValue("@RootDirectory", mBaseStream.RootDirectory)
							params.AddWithValue("@RequestedState", 1)
							params.AddWithValue("@MetadataFormat", mBaseStream.MetadataFormat)
							params.AddWithValue("@SharePath", mBaseStream.ClientPath)
							' As in SaveHardware, @ID comes from the row's original ID so the
							' update targets the loaded row.
							Dim pkP As SqlParameter = da.UpdateCommand.Parameters.Add("@ID", SqlDbType.Int)
							pkP.SourceColumn = "ID"
							pkP.SourceVersion = DataRowVersion.Original
							DT = New DataTable
							da.Fill(DT)
							Dim row As DataRow = DT.Rows(0)
							row("Name") = mBaseStream.Name
							row("StreamType") = mBaseStream.StreamType
							row("DeviceIDOrURL") = mBaseStream.DeviceIDOrURL
							row("Channels") = mBaseStream.AudioChannels
							row("AudioFrequency") = 0
							row("SharePath") = mBaseStream.ClientPath
							row("StandardiseAfterHours") = mBaseStream.StandardiseAfterHours
							row("ArchiveAfterHours") = mBaseStream.ArchiveAfterHours
							row("DeleteAfterHours") = mBaseStream.DeleteAfterHours
							row("RootDirectory") = mBaseStream.RootDirectory
							row("RequestedState") = 1
							' Hardware streams get an empty MetadataFormat in the row; other types
							' take the stream's value.
							If mBaseStream.StreamType = LoggingAudioFormat.StreamType.Hardware Then
								row("MetadataFormat") = ""
							Else
								row("MetadataFormat") = mBaseStream.MetadataFormat
							End If
							Append("Updating database", DebugMode.Normal, DebugIndent.None)
							' Sends the UpdateCommand for the row, which is Modified by the
							' assignments above.
							da.Update(New DataRow() {row})
						End Using
					End Using
				End If
				Append("Saving Log Hardware subscriptions", DebugMode.Normal, DebugIndent.None)
				' Hardware is skipped entirely when the stream has no hardware or no connection
				' list, so existing HardwareSubs rows are then left untouched.
				If mBaseStream.Hardware IsNot Nothing AndAlso mBaseStream.Hardware.Connections IsNot Nothing Then
					'Set the connection reference for any new Line connections
					For Each lc In mBaseStream.Hardware.Connections
						' Every connection, not only new ones, gets a reference derived from the
						' stream name before its subscriptions are saved.
						lc.ConnectionReference = GetHardwareConnectionReference(mBaseStream.Name)
					Next
					' A failed hardware save ends the save with its error.
					If Not SaveHardware(conn, mBaseStream.ID, mBaseStream.Hardware) Then Throw New DataException(mLastError)
				End If

				'Save any settings not held in the Log table (they probably should be getting moved into here more)
				Dim sqldb As New SQLDatabase(ConnStr)
				' These settings are stored outside the Log table, keyed by the current Log ID.
				Append("Saving Log settings", DebugMode.Normal, DebugIndent.None)
				' Dictionary.Add throws on a repeated key, so each setting name must appear once.
				Dim settings As New Dictionary(Of String, String)
				With settings
					.Add("General.Description", mBaseStream.Description)
					' Int of a Boolean gives -1 for True and 0 for False, so flags passed through
					' Int are stored as "-1" or "0"; the EPG flags further down are added without
					' Int and are stored as "True" or "False".
					.Add("General.Autostart", Int(mBaseStream.AutoStart))
					.Add("Audio.ProductionFormat", mBaseStream.ProductionFormat.ToString)
					.Add("Audio.StandardFormat", mBaseStream.StandardFormat.ToString)
					.Add("Audio.ArchiveFormat", mBaseStream.ArchiveFormat.ToString)
					.Add("Audio.PreviewFormat", mBaseStream.PreviewFormat.ToString)
					.Add("Audio.CreatePreviews", Int(mBaseStream.CreatePreviews))
					.Add("MetadataCapture.Enabled", Int(mBaseStream.CaptureMetadata))
					.Add("MetadataCapture.Fields", mBaseStream.MetadataFields)
					.Add("MetadataCapture.OnlyOnChange", Int(mBaseStream.OnlyLogMetadataOnChange))
					.Add("SilenceDetector.Enabled", Int(mBaseStream.EnableSilenceDetector))
					.Add("SilenceDetector.Threshold", mBaseStream.SilenceVolumePercent)
					.Add("SilenceDetector.StartTrigger", mBaseStream.SilenceStartTriggerSec)
					.Add("SilenceDetector.EndTrigger", mBaseStream.SilenceEndTriggerSec)
					.Add("SilenceDetector.Channels", mBaseStream.SilenceDetectorChannels)
					.Add("SilenceDetector.PulseHardwareLine", Int(mBaseStream.PulseHardwareLine))
					.Add("SilenceDetector.PulseSeconds", mBaseStream.PulseHardwareSs)
					.Add("SilenceDetector.SendEmail", Int(mBaseStream.SilenceAlarmSendEmail))
					.Add("SilenceDetector.SendEmailTo", mBaseStream.SilenceAlarmSendEmailTo)
					.Add("SilenceDetector.SendAdminEmail", Int(mBaseStream.SilenceSendAdminEmail))
					.Add("SilenceDetector.PulseServerName", mBaseStream.PulseHardwareServerName)
					.Add("SilenceDetector.PulseServerId", mBaseStream.PulseHardwareServerId)
					.Add("SilenceDetector.PulseDeviceName", mBaseStream.PulseDeviceName)
					.Add("SilenceDetector.PulseDeviceId", mBaseStream.PulseDeviceId)
					.Add("SilenceDetector.PulseLineId", mBaseStream.PulseHardwareLineId)
					.Add("SilenceDetector.PulseLineName", mBaseStream.PulseHardwareLineName)
					.Add("DAB.Enabled", Int(mBaseStream.DABEnabled))
					.Add("DAB.Port", mBaseStream.DABPort)
					.Add("DAB.ServiceName", mBaseStream.DABServiceName)
					' Passwords are stored only after encryption with CryptoAES, so any code
					' reading these settings must decrypt with the same arguments.
					.Add("DAB.ServicePassword", CryptoAES.Encrypt(mBaseStream.DABServicePass, "CRYPTO_PASSPHRASE", "CRYPTO_SALT", "CRYPTO_IV_16CHAR"))
					.Add("DAB.PassThruEnabled", Int(mBaseStream.DABPassThruEnabled))
					.Add("DAB.PassThruIP", mBaseStream.DABPassThruAddress)
					.Add("DAB.PassThruPort", mBaseStream.DABPassThruPort)
					.Add("DAB.PassThruServiceName", mBaseStream.DABPassThruServiceName)
					.Add("DAB.PassThruServicePassword", CryptoAES.Encrypt(mBaseStream.DABPassThruServicePass, "CRYPTO_PASSPHRASE", "CRYPTO_SALT", "CRYPTO_IV_16CHAR"))
					' Math.Abs keeps this stored value non-negative, unlike the flags passed
					' through Int.
					.Add("DAB.SendLateEmail", Math.Abs(Val(mBaseStream.DABSendLateEmail)))
					' Stores the TimeSpan as a total number of minutes, which can be fractional:
					' 90 seconds is stored as "1.5".
					.Add("Email.LateDabUpdateFrequencyMins", mBaseStream.DABEmailFrequency.TotalMinutes)
					.Add("EPG.Enabled", mBaseStream.EpgImportEnabled)
					.Add("EPG.Port", mBaseStream.EpgPort)
					.Add("EPG.SendLateEmail", mBaseStream.EpgSendLateEmail)
					.Add("EPG.SendLateEmailMins", mBaseStream.EpgLateEmailMins)
					.Add("MetadataCapture.CaptureTweets", Int(mBaseStream.CaptureTweets))
					.Add("MetadataCapture.CaptureTwitterAccounts", mBaseStream.CaptureTwitterAccounts)
					.Add("NowPlayingMetadata.Enabled", Int(mBaseStream.ImportNowPlaying))
					.Add("NowPlayingMetadata.Port", mBaseStream.NowPlayingPort)
				End With
				' A settings failure returns False with SQLDatabase's message, although the Log
				' row and hardware writes before it remain.
				If Not sqldb.SetLogSettings(settings, mBaseStream.ID) Then
					Save = False
					mLastError = sqldb.LastError
				Else
					Save = True
					mLastError = ""
				End If
			End Using
		Catch ex As Exception
			' Catches every exception above, including the DataException raised for a failed
			' hardware save, so its message ends up in LastError.
			mLastError = ex.Message
			Append(ex.Message, DebugMode.Normal, DebugIndent.None)
			Save = False
		Finally
			' DT is declared outside the Try so it can be disposed here after either branch.
			If DT IsNot Nothing Then DT.Dispose()
		End Try
		' Save is the function's return variable, so its value at this point is what the caller
		' receives.
		ExitMethod("Result=" & Save.ToString)
	End Function

	''' <summary>
	''' Called from outside this class to raise RecordingStarted to its subscribers.
	''' </summary>
	Public Sub OnRecordingStarted()
		RaiseEvent RecordingStarted(Me, EventArgs.Empty)
	End Sub

	Public Sub OnRecordingStopped()
		RaiseEvent RecordingStopped(Me, EventArgs.Empty)
	End Sub

	Public Sub OnRecordingUnknown()
		RaiseEvent RecordingUnknown(Me, EventArgs.Empty)
	End Sub

	Public ReadOnly Property LastError() As String
		Get
			Return mLastError
		End Get
	End Property

	''' <summary>
	''' Leaves mBaseStream as Nothing, so Load must run before Save.
	''' </summary>
	Public Sub New()
	End Sub

	''' <summary>
	''' Wraps an existing Stream, so the caller and this object share it and edits through either
	''' one are seen by Save.
	''' </summary>
	Public Sub New(ByRef baseStream As Stream)
		mBaseStream = baseStream
	End Sub
End Class
