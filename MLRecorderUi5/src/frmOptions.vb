Option Explicit On

Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Net.Mail
Imports System.ServiceProcess
Imports System.Threading
Imports GaldeLio.HardwareServiceCore5
Imports GaldeLio.MLCore5
Imports System.Net.NetworkInformation

''' <summary>
''' Options dialog that loads the application settings into its controls, tracks unsaved edits in
''' BeenEdited, and writes everything back with SaveSettings on OK, Apply or a confirmed Cancel.
''' Hardware servers are the exception: a removed server is deleted from the database at once, not
''' at the next save.
''' </summary>
Public Class frmOptions
    ''' <summary>
    ''' Backing field for BeenEdited; set it only through the property so cmdApply stays in step
    ''' with it.
    ''' </summary>
    Private mbEdited As Boolean
    ''' <summary>
    ''' Dirty flag for the whole dialog. Almost every control's change handler sets it, ReadSettings
    ''' clears it after loading, SaveSettings clears it after a full write, and cmdCancel reads it
    ''' to decide whether to ask about saving.
    ''' </summary>
    Private Property BeenEdited As Boolean
        Get
            Return mbEdited
        End Get
        Set(value As Boolean)
            ' Returning early on an unchanged value means cmdApply is only touched when the flag
            ' actually flips, so the many handlers firing on every keystroke do no extra work.
            If value = mbEdited Then Return
            mbEdited = value
            cmdApply.Enabled = mbEdited
        End Set
    End Property
	''' <summary>
	''' Used only from the Catch in ReadSettings. It sets SelectedIndex on both combo boxes, so it
	''' relies on ReadSettings having filled their item lists before the Try. The values 25 and
	''' index 2 ("Normal") match the defaults ReadSettings passes for those keys.
	''' </summary>
	Private Sub SetDefaults()
		'If we have a database error, set default values in the UI
		lvwHardwareServers.Items.Clear()
		txtMailServer.Text = ""
		txtFromEmail.Text = ""
		lvwEmails.Items.Clear()
		txtEmailPort.Text = "25"
		cboLogProcessorInterval.SelectedIndex = 0
		cboPriority.SelectedIndex = 2
		txtDisks.Text = ""
		txtDiskSizeThreshold.Text = ""
	End Sub
	''' <summary>
	''' Fills every control from the stored settings and ends by clearing BeenEdited, because
	''' filling the controls raises their change handlers. It should run before the user starts
	''' editing, or it overwrites their input.
	''' </summary>
	Public Sub ReadSettings()

        ___BRDebug.EnterMethod(DebugMode.Normal)

        Dim swLoad As New Stopwatch
		swLoad.Start()

		' The entries are minutes. SaveSettings stores the selected text as LogProcessor.Interval,
		' and cmdOK multiplies it by 60000 for its metrics.
		cboLogProcessorInterval.Items.Clear()
		With cboLogProcessorInterval.Items
			.Add(1)
			.Add(2)
			.Add(5)
			.Add(10)
			.Add(15)
			.Add(20)
			.Add(30)
			.Add(45)
			.Add(60)
		End With

		' Order matters. SaveSettings stores SelectedIndex and ReadSettings restores by index, so
		' 0, 1 and 2 mean Lowest, Below Normal and Normal. With spaces removed, the texts must
		' also match ThreadPriority names for cmdOK.
		cboPriority.Items.Clear()
        With cboPriority.Items
            .Add("Lowest")
            .Add("Below Normal")
            .Add("Normal")
        End With

        Dim sConnection As String
		Dim sqlDb As SQLDatabase
        Dim dictAppSettings As Dictionary(Of String, String)
        Dim iInterval As Integer
        Dim s As String
        Dim servers As List(Of ServerInfo)
        Dim sName, sAddr As String
        Dim lMinutes As Long
        Dim lNotificationThreshold As Long

        Try
			sConnection = My.Application.GetDatabaseConnectionString
			sqlDb = New SQLDatabase(sConnection)

			With sqlDb

				' All settings are read once into this dictionary. Every later lookup goes through
				' GetDictionarySetting on it, with the third argument as the value passed for that
				' key's default.
				dictAppSettings = sqlDb.GetAppSettings()

				cboPlaybackPathRoot.Text = sqlDb.GetDictionarySetting(dictAppSettings, "Playback.NetworkPathRoot", My.Computer.Name.ToLower)
				'Remove trailing backslash from the Playback.NetworkPathRoot setting
				If cboPlaybackPathRoot.Text.EndsWith("\") Then
					cboPlaybackPathRoot.Text = cboPlaybackPathRoot.Text.Substring(0, cboPlaybackPathRoot.Text.Length - 1)
				End If

				' Selects the entry whose number equals the stored interval. If no entry matches
				' (say, a stored 7), the selection is left unchanged.
				iInterval = 0
				For a As Integer = 0 To cboLogProcessorInterval.Items.Count - 1
					iInterval = sqlDb.GetDictionarySetting(dictAppSettings, "LogProcessor.Interval", 1)
					If Val(cboLogProcessorInterval.Items(a)) = iInterval Then
						cboLogProcessorInterval.SelectedIndex = a
						Exit For
					End If
				Next

                ' The priority is stored as an index into cboPriority, not as a name. A stored
                ' value above 2 makes SelectedIndex throw, which lands in the Catch and resets the
                ' form through SetDefaults.
                cboPriority.SelectedIndex = Val(sqlDb.GetDictionarySetting(dictAppSettings, "LogProcessor.Priority", 2))
                ' The stored count goes through ToRange with bounds 1 and 20 before it reaches the
                ' up-down control.
                updLogProcessorConcurrency.Value = ToRange(Val(sqlDb.GetDictionarySetting(dictAppSettings, "LogProcessor.ConcurrentProcessors", 20)), 1, 20)

                ' Builds the default disk list from ready fixed drives, as letters joined by
                ' commas; drives C and D give "C,D". The next line drops the trailing comma. A
                ' stored DiskSpace.Disks value replaces this default.
                s = String.Empty
                For Each d As IO.DriveInfo In My.Computer.FileSystem.Drives
                    If d.IsReady AndAlso d.DriveType = IO.DriveType.Fixed Then
                        s &= Strings.Left(d.RootDirectory.ToString, 1) & ","
                    End If
                Next
                s = Strings.Left(s, s.Length - 1)

                txtDisks.Text = sqlDb.GetDictionarySetting(dictAppSettings, "DiskSpace.Disks", s)
                txtDiskSizeThreshold.Text = Val(sqlDb.GetDictionarySetting(dictAppSettings, "DiskSpace.Threshold", 2048))

                ' Each row keeps its ServerInfo in Tag. SaveSettings, EditHardwareServer and the
                ' test code read the server back from there, and the empty third column is the
                ' status cell that TestServersAsync fills.
                servers = sqlDb.GetHardwareServers()
				For Each server As ServerInfo In servers
					Dim li As New ListViewItem(server.Description)
					li.SubItems.Add(server.Address)
					li.SubItems.Add("")
					li.Tag = server
					lvwHardwareServers.Items.Add(li)
				Next

                txtMailServer.Text = sqlDb.GetDictionarySetting(dictAppSettings, "Application.SMTPServer", "")

                ' The port is passed through ToRange with bounds 0 and UShort.MaxValue (65535);
                ' SaveSettings uses the same bounds.
                txtEmailPort.Text = ToRange(Val((sqlDb.GetDictionarySetting(dictAppSettings, "Application.EmailPort", "25"))), 0, UShort.MaxValue)

                txtFromEmail.Text = sqlDb.GetDictionarySetting(dictAppSettings, "Application.FromEmailAddress", "")
                ' The flag is stored as a number, and any nonzero value checks the box.
                chkUseEmailCredentials.Checked = (Val(sqlDb.GetDictionarySetting(dictAppSettings, "Application.UseEmailCredentials", "")) <> 0)
                If chkUseEmailCredentials.Checked Then
                    txtEmailUsername.Text = sqlDb.GetDictionarySetting(dictAppSettings, "Application.EmailUsername", "")
                    ' The password is stored encrypted. SaveSettings passes the same three
                    ' arguments to CryptoAES.Encrypt, and both calls must keep them identical or
                    ' saved passwords no longer decrypt.
                    txtEmailPassword.Text = CryptoAES.Decrypt(sqlDb.GetDictionarySetting(dictAppSettings, "Application.EmailPassword", ""), "CRYPTO_PASSPHRASE", "CRYPTO_SALT", "CRYPTO_IV_16CHAR")
                End If
                chkEmailSSL.Checked = (Val(sqlDb.GetDictionarySetting(dictAppSettings, "Application.EnableSSLEmail", "")) <> 0)
                ' No email row is selected after loading, so Edit and Remove start disabled.
                EnableEmailButtons()
				' CheckedChanged only fires when Checked changes. Calling the handler directly
				' enables or disables the username and password fields even when the loaded value
				' equals the initial one.
				chkUseEmailCredentials_CheckedChanged(chkUseEmailCredentials, EventArgs.Empty)

                ' Up to five alert recipients are kept in numbered keys 1 to 5. A slot whose
                ' address fails the check is not listed, so the list can hold fewer than five
                ' rows, and Tag records which slot each row came from.
                For k As Integer = 1 To 5
                    sName = sqlDb.GetDictionarySetting(dictAppSettings, "Application.EmailAlertName." & k, "")
                    sAddr = sqlDb.GetDictionarySetting(dictAppSettings, "Application.EmailAlertAddress." & k, "")
                    If (New RegexUtils).IsValidEmail(sAddr) Then
                        Dim lvi As New ListViewItem(sName)
                        lvi.SubItems.Add(sAddr)
                        ' SaveSettings writes slots by list position, not by this Tag, so rows are
                        ' renumbered from 1 on the next save.
                        lvi.Tag = k
                        lvwEmails.Items.Add(lvi)
                    Else
                        sqlDb.GetDictionarySetting(dictAppSettings, "Application.EmailAlertAddress." & k, "")
                    End If
                Next

                ' Flags are written as CInt of a Boolean, which is -1 for True and 0 for False.
                ' Any nonzero stored value therefore reads back as checked.
                chkEmailShortFile.Checked = (Val(sqlDb.GetDictionarySetting(dictAppSettings, "Application.EnableEmail.ShortFile", True)) <> False)

				chkEmailRecorderFailedToStart.Checked = (Val(sqlDb.GetDictionarySetting(dictAppSettings, "Application.EnableEmail.RecorderFailedToStart", True)) <> False)
				chkEmailRecorderExit.Checked = (Val(sqlDb.GetDictionarySetting(dictAppSettings, "Application.EnableEmail.RecorderExited", True)) <> False)

                ' Throttle default in minutes, used when the frequency key is missing: 15 here, 30
                ' for low disk space and 15 for logs stopped. SaveSettings writes the same three
                ' numbers as its defaults.
                lNotificationThreshold = 15

                chkLimitRecorderFailedToStart.Checked = (Val(sqlDb.GetDictionarySetting(dictAppSettings, "Application.EmailThrottle.RecorderFailedToStart", True)) <> False)
                lMinutes = Val(sqlDb.GetDictionarySetting(dictAppSettings, "Application.EmailFrequency.RecorderFailedToStart", lNotificationThreshold))
                ' The picker shows the minute count as a time of day, so 15 becomes 00:15 today
                ' and 90 becomes 01:30. SaveSettings reads back only hour, minute and second, so
                ' only counts below 1440 come back unchanged.
                dtLimitRecorderFailedToStart.Value = New Date(Now.Year, Now.Month, Now.Day, 0, 0, 0).Add(TimeSpan.FromMinutes(lMinutes))
                ' Applies the enable rules for this alert, its throttle box and its picker now.
                ' Setting Checked above raises the handlers only when the value actually changed.
                EnableEmailFrequency(chkEmailRecorderFailedToStart, chkLimitRecorderFailedToStart, dtLimitRecorderFailedToStart)

                lNotificationThreshold = 30

                chkEmailLowDiskSpace.Checked = (Val(sqlDb.GetDictionarySetting(dictAppSettings, "Application.EnableEmail.LowDiskSpace", True)) <> False)
                chkLimitLowDiskSpace.Checked = (Val(sqlDb.GetDictionarySetting(dictAppSettings, "Application.EmailThrottle.LowDiskSpace", True)) <> False)
                lMinutes = Val(sqlDb.GetDictionarySetting(dictAppSettings, "Application.EmailFrequency.LowDiskSpace", lNotificationThreshold))
                dtLimitLowDiskSpace.Value = New Date(Now.Year, Now.Month, Now.Day, 0, 0, 0).Add(TimeSpan.FromMinutes(lMinutes))
                EnableEmailFrequency(chkEmailLowDiskSpace, chkLimitLowDiskSpace, dtLimitLowDiskSpace)

                lNotificationThreshold = 15

                chkEmailDiskSpaceLogsStopped.Checked = (Val(sqlDb.GetDictionarySetting(dictAppSettings, "Application.EnableEmail.LogsStoppedLowDiskSpace", True)) <> False)
                chkLimitLowDiskSpaceLogsStopped.Checked = (Val(sqlDb.GetDictionarySetting(dictAppSettings, "Application.EmailThrottle.LogsStoppedLowDiskSpace", True)) <> False)
                lMinutes = Val(sqlDb.GetDictionarySetting(dictAppSettings, "Application.EmailFrequency.LogsStoppedLowDiskSpace", lNotificationThreshold))
                dtLimitLowDiskSpaceLogsStopped.Value = New Date(Now.Year, Now.Month, Now.Day, 0, 0, 0).Add(TimeSpan.FromMinutes(lMinutes))
                EnableEmailFrequency(chkEmailDiskSpaceLogsStopped, chkLimitLowDiskSpaceLogsStopped, dtLimitLowDiskSpaceLogsStopped)

                chkEmailLogProcessor.Checked = (Val(sqlDb.GetDictionarySetting(dictAppSettings, "Application.EnableEmail.LogProcessorErrors", True)) <> False)
                chkEmailLateDAB.Checked = (Val(sqlDb.GetDictionarySetting(dictAppSettings, "Application.EnableEmail.LateDAB", True)) <> False)
                chkEmailLateEPG.Checked = (Val(sqlDb.GetDictionarySetting(dictAppSettings, "Application.EnableEmail.LateEPG", True)) <> False)
            End With
			sqlDb = Nothing
		Catch ex As Exception
            s = "Exception in ReadSettings: " & ex.Message
            ___BRDebug.Append(s, DebugMode.Normal, DebugIndent.None)
            ' After a failure, the fields SetDefaults touches are reset. Controls already filled
            ' before the exception keep what was loaded.
            SetDefaults()
		End Try
		swLoad.Stop()

        ' Filling the controls above raised their change handlers, which all set BeenEdited.
        ' Clearing it here leaves the dialog clean with Apply disabled.
        BeenEdited = False

        ___BRDebug.ExitMethod(DebugMode.Normal)

    End Sub
    ''' <summary>
    ''' The enable rule shared by each throttled alert: the throttle box is usable only while the
    ''' alert is on, and the time picker only while both are on.
    ''' </summary>
    Private Sub EnableEmailFrequency(emailEnabled As CheckBox, throttlingEnabled As CheckBox, ByRef dt As DateTimePicker)
        dt.Enabled = (emailEnabled.Checked AndAlso throttlingEnabled.Checked)
        throttlingEnabled.Enabled = emailEnabled.Checked
    End Sub
    Private Sub EnableTestEmailButton()
		' A test email needs both an SMTP server and a From address; cmdSendTestEmail_Click checks
		' the same two fields again before sending.
		cmdSendTestEmail.Enabled = (Not String.IsNullOrWhiteSpace(txtMailServer.Text) AndAlso Not String.IsNullOrWhiteSpace(txtFromEmail.Text))
	End Sub
    Private Sub cmdAddHardware_Click(sender As Object, e As EventArgs) Handles cmdAddHardware.Click
        Using f As New frmHardwareServer
            ' Suggests localhost as "Local" only when the list is empty.
            If lvwHardwareServers.Items.Count = 0 Then
                f.txtAddress.Text = "localhost"
                f.txtDescription.Text = "Local"
            End If
            If f.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                ' The row holds the dialog's ServerInfo. SaveSettings inserts any row whose
                ' Reference is zero or less and updates the rest.
                Dim li As New ListViewItem(f.ServerInfo.Description)
                li.SubItems.Add(f.ServerInfo.Address)
                li.SubItems.Add("")
                li.Tag = f.ServerInfo
                li.Selected = True
                lvwHardwareServers.Items.Add(li)
                BeenEdited = True
            End If
        End Using
    End Sub
    Private Sub cmdAddEmail_Click(sender As Object, e As EventArgs) Handles cmdAddEmail.Click
        Using f As New frmEmailAddress
            If f.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                ' Rows added here get no Tag; saving uses list position, so this makes no
                ' difference.
                Dim li As New ListViewItem(f.txtName.Text)
                li.SubItems.Add(f.txtAddress.Text)
                lvwEmails.Items.Add(li)
                EnableEmailButtons()
                BeenEdited = True
            End If
        End Using
    End Sub
	Private Sub cmdEditEmail_Click(sender As Object, e As EventArgs) Handles cmdEditEmail.Click
		' Only the first selected row is edited.
		If lvwEmails.SelectedItems Is Nothing OrElse lvwEmails.SelectedItems.Count = 0 Then Exit Sub
		Using f As New frmEmailAddress
            f.txtName.Text = lvwEmails.SelectedItems(0).Text
            f.txtAddress.Text = lvwEmails.SelectedItems(0).SubItems(1).Text
			If f.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                lvwEmails.SelectedItems(0).Text = f.txtName.Text
                lvwEmails.SelectedItems(0).SubItems(1).Text = f.txtAddress.Text
                BeenEdited = True
            End If
        End Using
    End Sub
    Private Sub cmdRemoveEmail_Click(sender As Object, e As EventArgs) Handles cmdRemoveEmail.Click
        If lvwEmails.SelectedItems Is Nothing OrElse lvwEmails.SelectedItems.Count = 0 Then Exit Sub
        ' DefaultButton2 makes No the default answer, so pressing Enter keeps the entry.
        If MsgBox("Remove '" & lvwEmails.SelectedItems(0).Text & "' from the e-mails list ?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2, My.Application.Info.Title) = MsgBoxResult.Yes Then
            ' Only the list changes here. On the next save the later entries move up one slot and
            ' the freed last slot is written empty.
            lvwEmails.Items.Remove(lvwEmails.SelectedItems(0))
            EnableEmailButtons()
            BeenEdited = True
        End If
    End Sub
    Private Sub EnableEmailButtons()
        ' Remove is always enabled or disabled together with Edit.
        cmdEditEmail.Enabled = (lvwEmails.SelectedItems IsNot Nothing AndAlso lvwEmails.SelectedItems.Count <> 0)
        cmdRemoveEmail.Enabled = cmdEditEmail.Enabled
    End Sub
    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
		' Closes only when the save succeeded. On failure SaveSettings has already shown the
		' error, and the dialog stays open.
		If SaveSettings() Then
            Dim metrics As New Dictionary(Of String, Double)
            ' Interval entries are minutes; 5 gives 5 * 60 * 1000 = 300000 milliseconds.
            metrics.Add("logProcInterval", Val(cboLogProcessorInterval.Text) * 60 * 1000)

            Dim pri As ThreadPriority = ThreadPriority.Normal
            ' Removing spaces turns the combo text into a ThreadPriority name; "Below Normal"
            ' becomes BelowNormal.
            [Enum].TryParse(Of ThreadPriority)(cboPriority.Text.Replace(" ", ""), pri)
            metrics.Add("logProcPriority", pri)

            metrics.Add("diskSpaceThreshold", Val(txtDiskSizeThreshold.Text))

            metrics.Add("enabledEmailLateDAB", chkEmailLateDAB.Checked)
            metrics.Add("enabledEmailShortFile", chkEmailShortFile.Checked)
            metrics.Add("enabledEmailRecorderExited", chkEmailRecorderExit.Checked)
            metrics.Add("enabledEmailLowDiskSpace", chkEmailLowDiskSpace.Checked)
            metrics.Add("enabledEmailLogsStoppedDiskSpace", chkEmailDiskSpaceLogsStopped.Checked)
            metrics.Add("enabledEmailLogProcError", chkEmailLogProcessor.Checked)

            ' The chosen values are reported as one ApplicationOptions event carrying the
            ' dictionary above.
            My.Application.AppMetrics.TrackEvent("ApplicationOptions", Nothing, metrics)
            Close()
        End If
    End Sub
    Private Sub cmdApply_Click(sender As Object, e As EventArgs) Handles cmdApply.Click
        ' Same save as OK, but the form stays open. A failed save has already reported its error,
        ' so the return value is not needed here.
        SaveSettings()
    End Sub
	''' <summary>
	''' Writes every control back to the database and returns True only when all writes finished.
	''' Servers are saved first, then the settings, all over one connection with no transaction. A
	''' failure part way leaves the earlier writes in place.
	''' </summary>
	Private Function SaveSettings() As Boolean

        ___BRDebug.EnterMethod(DebugMode.Normal)

        Cursor = Cursors.WaitCursor

		' An empty From address is accepted. Only a non-empty address that fails the check asks
		' for confirmation.
		If txtFromEmail.Text.Trim.Length > 0 AndAlso Not (New RegexUtils).IsValidEmail(txtFromEmail.Text) Then
            If MsgBox("From e-mail address may be invalid." & StrDup(2, Environment.NewLine) & "Save anyway ?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, My.Application.Info.Title) = MsgBoxResult.No Then
                ' This return is before the Try, so the Finally below does not run; the cursor has
                ' to be restored here.
                Cursor = Cursors.Default
                Return False
            End If
        End If

        Try
			Dim tsTimeSpan As TimeSpan
			Dim defaultMinutes As Long

			Dim sConnection As String = My.Application.GetDatabaseConnectionString
			' One open connection serves the server rows and every WriteSettingToDatabase call
			' below. Using closes it even when a write throws.
			Using sqlConnection As New SqlConnection(sConnection)
				sqlConnection.Open()

                For Each li As ListViewItem In lvwHardwareServers.Items
                    Dim server As ServerInfo = TryCast(li.Tag, ServerInfo)
                    If server Is Nothing Then
                        ' Rows with no ServerInfo in Tag are skipped.
                        Continue For
                    End If

                    Using sqlCommand As New SqlCommand
                        sqlCommand.Connection = sqlConnection
                        ' A Reference of zero or less means the row was never stored.
                        ' SCOPE_IDENTITY returns the new ID, which is kept in the ServerInfo so a
                        ' second Apply updates the row instead of inserting it again.
                        If server.Reference <= 0 Then
                            sqlCommand.CommandText = "INSERT INTO [HardwareServers] (Address, Description) VALUES (@Address,@Description);SELECT SCOPE_IDENTITY()"
                            sqlCommand.Parameters.AddWithValue("@Address", server.Address)
                            sqlCommand.Parameters.AddWithValue("@Description", server.Description)
                            server.Reference = sqlCommand.ExecuteScalar()
                        Else
                            sqlCommand.CommandText = "UPDATE [HardwareServers] SET Address=@Address,Description=@Description WHERE ID=@Reference"
                            sqlCommand.Parameters.AddWithValue("@Reference", server.Reference)
                            sqlCommand.Parameters.AddWithValue("@Address", server.Address)
                            sqlCommand.Parameters.AddWithValue("@Description", server.Description)
                            sqlCommand.ExecuteNonQuery()
                        End If
                    End Using
                Next

                WriteSettingToDatabase(sqlConnection, "Application.EmailPort", CInt(ToRange(Val(txtEmailPort.Text), 0, UShort.MaxValue)), 0, False)

                WriteSettingToDatabase(sqlConnection, "Application.SMTPServer", txtMailServer.Text, "", False)
                WriteSettingToDatabase(sqlConnection, "Application.FromEmailAddress", txtFromEmail.Text, "", False)

                ' With credentials turned off, username and password are stored empty rather than
                ' kept.
                If chkUseEmailCredentials.Checked Then
                    WriteSettingToDatabase(sqlConnection, "Application.UseEmailCredentials", CStr(Math.Abs(Val(chkUseEmailCredentials.Checked))), "", False)
                    WriteSettingToDatabase(sqlConnection, "Application.EmailUsername", txtEmailUsername.Text, "", False)
                    WriteSettingToDatabase(sqlConnection, "Application.EmailPassword", CryptoAES.Encrypt(txtEmailPassword.Text, "CRYPTO_PASSPHRASE", "CRYPTO_SALT", "CRYPTO_IV_16CHAR"), "", False)
                Else
                    WriteSettingToDatabase(sqlConnection, "Application.UseEmailCredentials", CStr(0), "", False)
                    WriteSettingToDatabase(sqlConnection, "Application.EmailUsername", "", "", False)
                    WriteSettingToDatabase(sqlConnection, "Application.EmailPassword", "", "", False)
                End If

                WriteSettingToDatabase(sqlConnection, "Application.EnableSSLEmail", CStr(Math.Abs(Val(chkEmailSSL.Checked))), "0", False)

                ' Slots 1 to 5 take the first five rows in list order. Slots past the end of the
                ' list are written empty so removed recipients do not reappear on the next load.
                ' Rows beyond the fifth are not stored.
                For k As Integer = 1 To 5
					If (lvwEmails.Items.Count > k - 1) Then
						WriteSettingToDatabase(sqlConnection, "Application.EmailAlertName." & k, lvwEmails.Items(k - 1).Text, "", False)
						WriteSettingToDatabase(sqlConnection, "Application.EmailAlertAddress." & k, lvwEmails.Items(k - 1).SubItems(1).Text, "", False)
					Else
						WriteSettingToDatabase(sqlConnection, "Application.EmailAlertName." & k, "", "", False)
						WriteSettingToDatabase(sqlConnection, "Application.EmailAlertAddress." & k, "", "", False)
					End If
				Next

				' CInt(True) is -1 and CInt(False) is 0; ReadSettings treats any nonzero value as
				' checked.
				WriteSettingToDatabase(sqlConnection, "Application.EnableEmail.ShortFile", CInt(chkEmailShortFile.Checked), 1, False)

				defaultMinutes = 15
				WriteSettingToDatabase(sqlConnection, "Application.EnableEmail.RecorderFailedToStart", CInt(chkEmailRecorderFailedToStart.Checked), 1, False)
				' Turns the picker's time back into minutes; 01:30:00 gives 90. CULng rounds to
				' the nearest whole number, so 00:15:40 (15.67 minutes) gives 16.
				tsTimeSpan = New TimeSpan(dtLimitRecorderFailedToStart.Value.Hour, dtLimitRecorderFailedToStart.Value.Minute, dtLimitRecorderFailedToStart.Value.Second)
                WriteSettingToDatabase(sqlConnection, "Application.EmailFrequency.RecorderFailedToStart", CULng(tsTimeSpan.TotalMinutes), CULng(defaultMinutes), False)
                WriteSettingToDatabase(sqlConnection, "Application.EmailThrottle.RecorderFailedToStart", CInt(chkLimitRecorderFailedToStart.Checked), 0, False)

                WriteSettingToDatabase(sqlConnection, "Application.EnableEmail.RecorderExited", CInt(chkEmailRecorderExit.Checked), 1, False)

                defaultMinutes = 30
				WriteSettingToDatabase(sqlConnection, "Application.EnableEmail.LowDiskSpace", CInt(chkEmailLowDiskSpace.Checked), 1, False)
                tsTimeSpan = New TimeSpan(dtLimitLowDiskSpace.Value.Hour, dtLimitLowDiskSpace.Value.Minute, dtLimitLowDiskSpace.Value.Second)
                WriteSettingToDatabase(sqlConnection, "Application.EmailFrequency.LowDiskSpace", CULng(tsTimeSpan.TotalMinutes), CULng(defaultMinutes), False)
                WriteSettingToDatabase(sqlConnection, "Application.EmailThrottle.LowDiskSpace", CInt(chkLimitLowDiskSpace.Checked), 0, False)

                defaultMinutes = 15
                WriteSettingToDatabase(sqlConnection, "Application.EnableEmail.LogsStoppedLowDiskSpace", CInt(chkEmailDiskSpaceLogsStopped.Checked), 1, False)
                tsTimeSpan = New TimeSpan(dtLimitLowDiskSpaceLogsStopped.Value.Hour, dtLimitLowDiskSpaceLogsStopped.Value.Minute, dtLimitLowDiskSpaceLogsStopped.Value.Second)
                WriteSettingToDatabase(sqlConnection, "Application.EmailFrequency.LogsStoppedLowDiskSpace", CULng(tsTimeSpan.TotalMinutes), CULng(defaultMinutes), False)
                WriteSettingToDatabase(sqlConnection, "Application.EmailThrottle.LogsStoppedLowDiskSpace", CInt(chkLimitLowDiskSpaceLogsStopped.Checked), 0, False)

                WriteSettingToDatabase(sqlConnection, "Application.EnableEmail.LogProcessorErrors", CInt(chkEmailLogProcessor.Checked), 1, False)

                ' Installs that are not Pro always store 0 for the late DAB and EPG alerts,
                ' whatever the boxes show.
                If My.Application.ProductFeatures.ProductType = ProductTypeEnum.Pro Then
                    WriteSettingToDatabase(sqlConnection, "Application.EnableEmail.LateDAB", CInt(chkEmailLateDAB.Checked), 1, False)
                    WriteSettingToDatabase(sqlConnection, "Application.EnableEmail.LateEPG", CInt(chkEmailLateEPG.Checked), 1, False)
                Else
                    WriteSettingToDatabase(sqlConnection, "Application.EnableEmail.LateDAB", 0, 0, False)
                    WriteSettingToDatabase(sqlConnection, "Application.EnableEmail.LateEPG", 0, 0, False)
                End If

                ' With nothing selected the combo text is empty. CInt then throws, and the save
                ' fails with the message below.
                WriteSettingToDatabase(sqlConnection, "LogProcessor.Interval", CInt(cboLogProcessorInterval.Text), 2, False)
                ' The priority is stored as the combo index, which ReadSettings restores directly.
                WriteSettingToDatabase(sqlConnection, "LogProcessor.Priority", cboPriority.SelectedIndex, 2, False)
                WriteSettingToDatabase(sqlConnection, "LogProcessor.ConcurrentProcessors", CInt(ToRange(updLogProcessorConcurrency.Value, 1, updLogProcessorConcurrency.Maximum)), 20, False)

                WriteSettingToDatabase(sqlConnection, "DiskSpace.Disks", txtDisks.Text, "", False)
				WriteSettingToDatabase(sqlConnection, "DiskSpace.Threshold", CInt(Val(txtDiskSizeThreshold.Text)), 2048, False)

                ' A blank root falls back to the lower-case computer name, and a backslash is
                ' appended; "srv01" is stored as "srv01\", which ReadSettings strips again.
                Dim s As String = cboPlaybackPathRoot.Text
				If s.Trim.Length = 0 Then
					s = My.Computer.Name.ToLower
				End If
				If Not s.EndsWith("\") Then s &= "\"
				WriteSettingToDatabase(sqlConnection, "Playback.NetworkPathRoot", s, "", False)

            End Using
            ' Only reached after every write. A failure leaves BeenEdited set, so cmdCancel still
            ' asks about saving.
            BeenEdited = False
            Return True
        Catch ex As Exception
            MsgBox("There was a problem saving the options:" & StrDup(2, Environment.NewLine) & ex.Message, MsgBoxStyle.Exclamation, My.Application.Info.Title)
            Dim s As String = "Exception in SaveSettings: " & ex.Message
            ___BRDebug.Append(s, DebugMode.Normal, DebugIndent.None)
            Return False
        Finally
            ' Runs for both success and error paths, but not for the early return above the Try.
            Cursor = Cursors.Default
            ___BRDebug.ExitMethod(DebugMode.Normal)
        End Try
    End Function
    Private Sub lvwHardwareServers_HandleCreated(sender As Object, e As EventArgs) Handles lvwHardwareServers.HandleCreated
        EnableDoubleBuffering(lvwHardwareServers, True)
    End Sub
    ''' <summary>
    ''' The column widths are reapplied on every layout pass. The empty Catch covers a list with
    ''' fewer than three columns.
    ''' </summary>
    Private Sub lvwHardwareServers_Layout(sender As Object, e As LayoutEventArgs) Handles lvwHardwareServers.Layout
        Try
            lvwHardwareServers.Columns(0).Width = 195
            lvwHardwareServers.Columns(1).Width = 195
            lvwHardwareServers.Columns(2).Width = 115
        Catch ex As Exception
        End Try
    End Sub
    Private Sub lvwHardwareServers_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles lvwHardwareServers.MouseDoubleClick
        EditHardwareServer()
    End Sub
	''' <summary>
	''' Called on selection change and after a removal; Add is always available.
	''' </summary>
	Private Sub EnableButtons()
		cmdAddHardware.Enabled = True
		cmdEditHardware.Enabled = (lvwHardwareServers.Items.Count <> 0 AndAlso lvwHardwareServers.SelectedItems IsNot Nothing)
		cmdRemoveHardware.Enabled = (lvwHardwareServers.Items.Count <> 0 AndAlso lvwHardwareServers.SelectedItems IsNot Nothing)
	End Sub
	Private Sub EditHardwareServer()
		' Both double-click and the Edit button come here. Nothing happens without a selection or
		' when the row has no ServerInfo.
		If lvwHardwareServers.SelectedItems Is Nothing OrElse lvwHardwareServers.SelectedItems.Count = 0 Then Exit Sub
		Dim server As ServerInfo = TryCast(lvwHardwareServers.SelectedItems(0).Tag, ServerInfo)
		If server Is Nothing Then Exit Sub
		Using f As New frmHardwareServer
			f.IsNew = False
			' The dialog receives the existing ServerInfo with IsNew False. The ServerInfo it
			' returns replaces the Tag, and its Reference then decides whether SaveSettings
			' updates or inserts.
			f.ServerInfo = server
			If f.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                lvwHardwareServers.SelectedItems(0).Tag = f.ServerInfo
                lvwHardwareServers.SelectedItems(0).Text = f.ServerInfo.Description
                lvwHardwareServers.SelectedItems(0).SubItems(1).Text = f.ServerInfo.Address
                BeenEdited = True
            End If
        End Using
    End Sub
    Private Sub cmdEditHardware_Click(sender As Object, e As EventArgs) Handles cmdEditHardware.Click
        EditHardwareServer()
    End Sub
	Private Sub frmOptions_Load(sender As Object, e As EventArgs) Handles MyBase.Load
		ListPlaybackRootEntries()
		' Users outside the local Administrators group see the shield icon on the AutoLogon
		' button. BCM_SETSHIELD is sent to the button's handle, and FlatStyle.System lets the
		' system draw it.
		If Not My.User.CurrentPrincipal.IsInRole("BUILTIN\Administrators") Then
			cmdAutoLogonChange.FlatStyle = FlatStyle.System
			Call ModCommon.NativeMethods.SendMessage(cmdAutoLogonChange.Handle, BCM_SETSHIELD, 0, New System.IntPtr(1))
		End If
		' The account label stays hidden until ShowAutoLogonStatus, run from Shown, finds auto
		' logon configured.
		lblAutoLogonAccount.Text = ""
		lblAutoLogonAccount.Visible = False
		EnableButtons()
		' Only the EPG box is disabled here. SaveSettings stores 0 for both late alerts on non-Pro
		' installs regardless.
		If My.Application.ProductFeatures.ProductType <> ProductTypeEnum.Pro Then
			chkEmailLateEPG.Enabled = False
		End If
	End Sub
	Private Sub cmdAutoLogonChange_Click(sender As Object, e As EventArgs) Handles cmdAutoLogonChange.Click

		' launch the GaldeLio AutoLogon application

		Const sAppName As String = "GaldeLio AutoLogon"

		' AutoLogon is expected at a fixed path under Common Program Files.
		Dim sFile As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles) & "\GaldeLio Shared\AutoLogon\AutoLogon2.exe"
		If CheckFileExists(sFile) Then
			Try
				' launch AutoLogon and allow it to elevate itself if needed
				Dim proc As New Process With {.EnableRaisingEvents = True, .StartInfo = (New ProcessStartInfo With {.FileName = sFile, .UseShellExecute = True, .Verb = "runas"})}
				' When AutoLogon exits, the Winlogon values are read again so the labels show any
				' change it made.
				AddHandler proc.Exited, AddressOf AutoLogonProcessExited
				proc.Start()
			Catch ex As Exception
				' Launch errors include the user declining the elevation prompt; they are reported
				' without closing the dialog.
				ReportError("launching the " & sAppName & " application", ex, False)
			End Try
		Else
			MsgBox("Could not find the " & sAppName & " application in:" & StrDup(2, Environment.NewLine) & sFile, MsgBoxStyle.Exclamation, My.Application.Info.Title)
		End If

	End Sub
	''' <summary>
	''' Exited is raised on a worker thread, so ShowAutoLogonStatus marshals itself to the UI
	''' thread. The handler is then detached and the process disposed.
	''' </summary>
	Private Sub AutoLogonProcessExited(sender As Object, e As EventArgs)
		ShowAutoLogonStatus()
		Dim proc As Process = CType(sender, Process)
		If proc IsNot Nothing Then RemoveHandler proc.Exited, AddressOf AutoLogonProcessExited
		proc?.Dispose()
	End Sub
	Private Sub ShowAutoLogonStatus()
		' Called from Shown on the UI thread and from AutoLogonProcessExited on a worker thread.
		' Invoke reruns it on the UI thread and waits for it to finish.
		If InvokeRequired Then
			Invoke(New MethodInvoker(AddressOf ShowAutoLogonStatus))
			Return
		End If
		___BRDebug.EnterMethod()
		' The 64-bit view makes a 32-bit process read the real Winlogon key rather than its
		' redirected copy.
		Dim bConfigured As Boolean, regView As Microsoft.Win32.RegistryView = Microsoft.Win32.RegistryView.Registry64
		Using hklm As Microsoft.Win32.RegistryKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, regView), regKey As Microsoft.Win32.RegistryKey = hklm.OpenSubKey("SOFTWARE\Microsoft\Windows NT\CurrentVersion\Winlogon", False)
			' AutoAdminLogon is held as a string such as "1", which VB converts to Boolean here. A
			' missing key leaves bConfigured False.
			bConfigured = regKey IsNot Nothing AndAlso regKey.GetValue("AutoAdminLogon")
			If bConfigured Then
				Dim sDomain As String = regKey.GetValue("DefaultDomainName")
				Dim sUser As String = regKey.GetValue("DefaultUserName")
				lblAutoLogonStatus.Text = "This computer will automatically logon to Windows as:"
				lblAutoLogonAccount.Text = String.Format("{0}\{1}", sDomain, sUser)
			Else
				lblAutoLogonStatus.Text = "This computer is not configured to automatically log on to Windows."
				lblAutoLogonAccount.Text = ""
			End If
		End Using
		lblAutoLogonAccount.Visible = bConfigured
		___BRDebug.ExitMethod()
	End Sub
    Private Sub frmOptions_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
		ShowAutoLogonStatus()
	End Sub
	''' <summary>
	''' Unlike the other list edits, removal goes to the database straight away, so Cancel cannot
	''' bring the server back.
	''' </summary>
	Private Sub cmdRemoveHardware_Click(sender As Object, e As EventArgs) Handles cmdRemoveHardware.Click

		' remove an hardware server from the list

		If lvwHardwareServers.SelectedItems Is Nothing OrElse lvwHardwareServers.SelectedItems.Count = 0 Then Exit Sub

		Dim server As ServerInfo = TryCast(lvwHardwareServers.SelectedItems(0).Tag, ServerInfo)
		If server Is Nothing Then Exit Sub

		Dim sConnection As String
		Dim iReply As Integer

		sConnection = My.Application.GetDatabaseConnectionString

		' check whether hardware server is used by any logger

		If SQLDatabase.HardwareServerHasSubscriptions(sConnection, server.Reference) Then
			MsgBox("This Hardware Server cannot be removed as it is in use.", MsgBoxStyle.Exclamation, My.Application.Info.Title)
			Exit Sub
		End If

		If MsgBox("Are you sure you want to remove this Hardware Server ?" & StrDup(2, Environment.NewLine) & "This cannot be undone.", MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2, My.Application.Info.Title) = MsgBoxResult.No Then Exit Sub

		' delete the hardware server

		sConnection = My.Application.GetDatabaseConnectionString

		' A nonzero reply is treated as failure, and the row stays in the list.
		iReply = SQLDatabase.DeleteHardwareServer(sConnection, server.Reference)

		If iReply <> 0 Then
			MsgBox("There was a problem removing the Hardware Server.", MsgBoxStyle.Exclamation, My.Application.Info.Title)
			Exit Sub
		End If

        lvwHardwareServers.Items.Remove(lvwHardwareServers.SelectedItems(0))
        EnableButtons()
        BeenEdited = True
    End Sub
    ''' <summary>
    ''' Fills the playback root suggestions in order: this computer's IPv4 addresses, its upper-case
    ''' name, then its lower-case name joined to each active interface's DNS suffix, such as
    ''' "pc1.corp.local". Two interfaces with the same suffix add the same entry twice.
    ''' </summary>
    Private Sub ListPlaybackRootEntries()
        Dim ips() As IPAddress = Dns.GetHostAddresses(My.Computer.Name)
        Dim enumIPs As New List(Of String)
        Dim ipProperties As IPInterfaceProperties
        For Each ip As IPAddress In ips
            ' Only InterNetwork (IPv4) addresses are offered; IPv6 ones are skipped.
            If ip.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                enumIPs.Add(ip.ToString)
            End If
        Next
        enumIPs.Add(My.Computer.Name.ToUpper)

        Dim nics() As NetworkInterface = NetworkInterface.GetAllNetworkInterfaces
        Dim sDnsSuffix As String
        For Each nic As NetworkInterface In nics
            If nic.OperationalStatus = OperationalStatus.Up Then
                ipProperties = nic.GetIPProperties
                sDnsSuffix = ipProperties.DnsSuffix
                If Not String.IsNullOrWhiteSpace(sDnsSuffix) Then
                    enumIPs.Add(My.Computer.Name.ToLower & "." & sDnsSuffix)
                End If
            End If
        Next

        For Each s As String In enumIPs
            cboPlaybackPathRoot.Items.Add(s)
        Next
    End Sub
    Private Sub cboPlaybackPathRoot_DropDown(sender As Object, e As EventArgs) Handles cboPlaybackPathRoot.DropDown
        ' The list is rebuilt each time it drops down, so it follows network changes made while
        ' the dialog is open.
        cboPlaybackPathRoot.Items.Clear()
        ListPlaybackRootEntries()
    End Sub

    Private Sub lvwHardwareServers_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lvwHardwareServers.SelectedIndexChanged
        EnableButtons()
    End Sub

    Private Sub lvwEmails_HandleCreated(sender As Object, e As EventArgs) Handles lvwEmails.HandleCreated
        EnableDoubleBuffering(lvwEmails, True)
    End Sub

    ''' <summary>
    ''' Checks the server and From fields, asks for a recipient prefilled with the From address,
    ''' then sends on a worker thread. The UI thread waits up to 10 seconds for the result.
    ''' </summary>
    Private Sub cmdSendTestEmail_Click(sender As Object, e As EventArgs) Handles cmdSendTestEmail.Click
        If String.IsNullOrWhiteSpace(txtMailServer.Text) Then
            MsgBox("A test email cannot be sent without an SMTP Mail Server.", MsgBoxStyle.Exclamation, My.Application.Info.Title)
            Exit Sub
        End If
        If String.IsNullOrWhiteSpace(txtFromEmail.Text) Then
            MsgBox("A test email cannot be sent without a From Address.", MsgBoxStyle.Exclamation, My.Application.Info.Title)
            Exit Sub
        End If
        Using f As New frmTestEmail
            f.txtAddress.Text = txtFromEmail.Text
            If f.ShowDialog(Me) <> Windows.Forms.DialogResult.OK Then
                Exit Sub
            End If

            Cursor = Cursors.WaitCursor
            cmdSendTestEmail.Enabled = False
            Dim sMsg As String = ""
            ' Result shared with the worker: -1 means still running (treated as a timeout), 0
            ' means sent, and 1 means failed with the text in sMsg.
            Dim lMsgResult As Integer = -1
            Dim sw As New Stopwatch
            ' The thread works on copies of the entries, as the controls belong to this thread.
            Dim sTo As String = f.txtAddress.Text, sFrom As String = txtFromEmail.Text, sServer As String = txtMailServer.Text, sPort As String = txtEmailPort.Text
            Dim bCredentials As Boolean = chkUseEmailCredentials.Checked, sUser As String = txtEmailUsername.Text, sPassword As String = txtEmailPassword.Text, bSsl As Boolean = chkEmailSSL.Checked
            ' The worker catches every exception and reports only through sMsg and lMsgResult, so
            ' nothing escapes the thread.
            Dim thread As New Thread( _
                Sub()
                    Try
                        Using mailMessage As New MailMessage
                            mailMessage.To.Add(sTo)
                            mailMessage.From = New MailAddress(sFrom)

                            Using smtpClient As New SmtpClient
                                smtpClient.Host = sServer
                                ' The port is applied only when positive; otherwise SmtpClient
                                ' keeps its own default port.
                                If Val(sPort) > 0 Then smtpClient.Port = CType(Val(sPort), Integer)

                                If bCredentials Then
                                    ' Default credentials are turned off before explicit
                                    ' credentials are assigned.
                                    smtpClient.UseDefaultCredentials = False
                                    smtpClient.Credentials = New NetworkCredential(sUser, sPassword)
                                End If

                                smtpClient.EnableSsl = bSsl

                                mailMessage.Subject = "GaldeLio Myriad Logging v5 Test Email"
                                mailMessage.Body = "This is a test email from GaldeLio Myriad Logging v5"
                                smtpClient.Send(mailMessage)
                            End Using
                        End Using
                        lMsgResult = 0
                    Catch ex As Exception
                        sMsg = ex.Message
                        ' The inner exception's message is appended because it may carry the
                        ' underlying cause.
                        If ex.InnerException IsNot Nothing Then
                            sMsg &= " : " & ex.InnerException.Message
                        End If
                        lMsgResult = 1
                    End Try
                End Sub
            )
            ' A background thread does not keep the process alive, so a send still running after
            ' the timeout cannot block exit.
            thread.IsBackground = True
            sw.Start()
            thread.Start()
            ' Polls Join every 20 ms for at most 10000 ms on the UI thread, so the form handles no
            ' input meanwhile. On timeout lMsgResult is still -1, and a late result from the
            ' thread is never shown.
            Do While sw.ElapsedMilliseconds < 10000
                If thread.Join(20) Then Exit Do
            Loop
            cmdSendTestEmail.Enabled = True
            Cursor = Cursors.Default
            Select Case lMsgResult
                Case -1
                    MsgBox("The attempt to send a test email timed out after 00:00:10.", MsgBoxStyle.Exclamation, My.Application.Info.Title)
                Case 0
                    MsgBox("The test email was sent.", MsgBoxStyle.Information, My.Application.Info.Title)
                Case 1
                    ReportError("sending a test email", sMsg, False)
            End Select
        End Using

    End Sub
	Private Sub txtMailServer_TextChanged(sender As Object, e As EventArgs) Handles txtMailServer.TextChanged
		EnableTestEmailButton()
		' Also fires while ReadSettings loads, which is why ReadSettings clears the flag at its
		' end.
		BeenEdited = True
	End Sub
    Private Sub txtFromEmail_TextChanged(sender As Object, e As EventArgs) Handles txtFromEmail.TextChanged
        EnableTestEmailButton()
        BeenEdited = True
    End Sub

    Private Sub lvwEmails_MouseClick(sender As Object, e As MouseEventArgs) Handles lvwEmails.MouseClick
        ' Edit and Remove follow the row the mouse selected.
        EnableEmailButtons()
    End Sub

    Private Sub lvwEmails_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles lvwEmails.MouseDoubleClick
        ' A double-click behaves like the Edit button on the selected recipient.
        cmdEditEmail_Click(sender, EventArgs.Empty)
    End Sub

	''' <summary>
	''' ReadSettings also calls this directly; the BeenEdited it sets there is cleared when loading
	''' ends.
	''' </summary>
	Private Sub chkUseEmailCredentials_CheckedChanged(sender As Object, e As EventArgs) Handles chkUseEmailCredentials.CheckedChanged
		lblEmailUsername.Enabled = chkUseEmailCredentials.Checked
		txtEmailUsername.Enabled = chkUseEmailCredentials.Checked
		lblEmailPassword.Enabled = chkUseEmailCredentials.Checked
		txtEmailPassword.Enabled = chkUseEmailCredentials.Checked
		BeenEdited = True
	End Sub

	Private Sub txtEmailPassword_GotFocus(sender As Object, e As EventArgs) Handles txtEmailPassword.GotFocus
		' SelectAll is posted rather than run at once, so it happens after the focus change and
		' any caret placement from a click, leaving the whole text selected.
		BeginInvoke(New Action(Sub() txtEmailPassword.SelectAll()))
	End Sub
	Private Sub txtEmailUsername_GotFocus(sender As Object, e As EventArgs) Handles txtEmailUsername.GotFocus
		BeginInvoke(New Action(Sub() txtEmailUsername.SelectAll()))
	End Sub

	Private Sub txtDisks_TextChanged(sender As Object, e As EventArgs) Handles txtDisks.TextChanged
        BeenEdited = True
    End Sub

    Private Sub txtDiskSizeThreshold_TextChanged(sender As Object, e As EventArgs) Handles txtDiskSizeThreshold.TextChanged
        BeenEdited = True
    End Sub

    Private Sub cboLogProcessorInterval_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboLogProcessorInterval.SelectedIndexChanged
        BeenEdited = True
    End Sub

    Private Sub cboPriority_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboPriority.SelectedIndexChanged
        BeenEdited = True
    End Sub

    Private Sub cboPlaybackPathRoot_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboPlaybackPathRoot.SelectedIndexChanged
        BeenEdited = True
    End Sub
    Private Sub cboPlaybackPathRoot_TextChanged(sender As Object, e As EventArgs) Handles cboPlaybackPathRoot.TextChanged
        BeenEdited = True
    End Sub
    Private Sub txtEmailPort_TextChanged(sender As Object, e As EventArgs) Handles txtEmailPort.TextChanged
        BeenEdited = True
    End Sub
    Private Sub txtEmailUsername_TextChanged(sender As Object, e As EventArgs) Handles txtEmailUsername.TextChanged
        BeenEdited = True
    End Sub
    Private Sub txtEmailPassword_TextChanged(sender As Object, e As EventArgs) Handles txtEmailPassword.TextChanged
        BeenEdited = True
    End Sub
    Private Sub chkEmailSSL_CheckedChanged(sender As Object, e As EventArgs) Handles chkEmailSSL.CheckedChanged
        BeenEdited = True
    End Sub
    Private Sub chkEmailLateDAB_CheckedChanged(sender As Object, e As EventArgs) Handles chkEmailLateDAB.CheckedChanged
        BeenEdited = True
    End Sub

    Private Sub chkEmailShortFile_CheckedChanged(sender As Object, e As EventArgs) Handles chkEmailShortFile.CheckedChanged
        BeenEdited = True
    End Sub

    Private Sub chkEmailRecorderExit_CheckedChanged(sender As Object, e As EventArgs) Handles chkEmailRecorderExit.CheckedChanged
        BeenEdited = True
    End Sub
    Private Sub chkEmailLowDiskSpace_CheckedChanged(sender As Object, e As EventArgs) Handles chkEmailLowDiskSpace.CheckedChanged
        ' The same enable rule as EnableEmailFrequency, applied whenever the alert box toggles.
        chkLimitLowDiskSpace.Enabled = chkEmailLowDiskSpace.Checked
        dtLimitLowDiskSpace.Enabled = chkEmailLowDiskSpace.Checked AndAlso chkLimitLowDiskSpace.Checked
        BeenEdited = True
    End Sub
    Private Sub chkEmailDiskSpaceLogsStopped_CheckedChanged(sender As Object, e As EventArgs) Handles chkEmailDiskSpaceLogsStopped.CheckedChanged
        chkLimitLowDiskSpaceLogsStopped.Enabled = chkEmailDiskSpaceLogsStopped.Checked
        dtLimitLowDiskSpaceLogsStopped.Enabled = chkEmailDiskSpaceLogsStopped.Checked AndAlso chkLimitLowDiskSpaceLogsStopped.Checked
        BeenEdited = True
    End Sub

    Private Sub chkEmailLogProcessor_CheckedChanged(sender As Object, e As EventArgs) Handles chkEmailLogProcessor.CheckedChanged
        BeenEdited = True
    End Sub

    Private Sub chkEmailSilence_CheckedChanged(sender As Object, e As EventArgs)
        BeenEdited = True
    End Sub

    Private Sub dtLimitLowDiskSpace_ValueChanged(sender As Object, e As EventArgs) Handles dtLimitLowDiskSpace.ValueChanged
        BeenEdited = True
    End Sub

    Private Sub dtLimitLowDiskSpaceLogsStopped_ValueChanged(sender As Object, e As EventArgs) Handles dtLimitLowDiskSpaceLogsStopped.ValueChanged
        BeenEdited = True
    End Sub

    Private Sub chkEmailRecorderFailedToStart_CheckedChanged(sender As Object, e As EventArgs) Handles chkEmailRecorderFailedToStart.CheckedChanged
        chkLimitRecorderFailedToStart.Enabled = chkEmailRecorderFailedToStart.Checked
        ' Reading the throttle box's Enabled, just set from the alert box, gives the same result
        ' as testing both boxes.
        dtLimitRecorderFailedToStart.Enabled = chkLimitRecorderFailedToStart.Enabled AndAlso chkLimitRecorderFailedToStart.Checked
        BeenEdited = True
    End Sub

    Private Sub chkLimitLowDiskSpace_CheckedChanged(sender As Object, e As EventArgs) Handles chkLimitLowDiskSpace.CheckedChanged
        dtLimitLowDiskSpace.Enabled = chkLimitLowDiskSpace.Enabled AndAlso chkLimitLowDiskSpace.Checked
        BeenEdited = True
    End Sub

    Private Sub chkLimitLowDiskSpaceLogsStopped_CheckedChanged(sender As Object, e As EventArgs) Handles chkLimitLowDiskSpaceLogsStopped.CheckedChanged
        dtLimitLowDiskSpaceLogsStopped.Enabled = chkLimitLowDiskSpaceLogsStopped.Enabled AndAlso chkLimitLowDiskSpaceLogsStopped.Checked
        BeenEdited = True
    End Sub

    Private Sub chkEmailLateEPG_CheckedChanged(sender As Object, e As EventArgs) Handles chkEmailLateEPG.CheckedChanged
        BeenEdited = True
    End Sub

    Private Sub dtLimitRecorderFailedToStart_ValueChanged(sender As Object, e As EventArgs) Handles dtLimitRecorderFailedToStart.ValueChanged
        BeenEdited = True
    End Sub

    Private Sub chkLimitRecorderFailedToStart_CheckedChanged(sender As Object, e As EventArgs) Handles chkLimitRecorderFailedToStart.CheckedChanged
        dtLimitRecorderFailedToStart.Enabled = chkLimitRecorderFailedToStart.Enabled AndAlso chkLimitRecorderFailedToStart.Checked
        BeenEdited = True
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        ' The prompt appears only when there are unsaved changes.
        If Not BeenEdited Then Return
        Select Case MsgBox("You have unsaved changes.  Do you want to save them ?", MsgBoxStyle.Question + MsgBoxStyle.YesNoCancel, My.Application.Info.Title)
            Case MsgBoxResult.Yes
                If SaveSettings() Then
                    ' Yes saves and closes. A failed save, like the Cancel answer, sets
                    ' DialogResult to None, which keeps the dialog open; No closes without saving.
                    DialogResult = Windows.Forms.DialogResult.Cancel
                Else
                    DialogResult = Windows.Forms.DialogResult.None
                End If
            Case MsgBoxResult.No
                DialogResult = Windows.Forms.DialogResult.Cancel
            Case MsgBoxResult.Cancel
                DialogResult = Windows.Forms.DialogResult.None
        End Select
    End Sub

    ''' <summary>
    ''' Edit and Remove are disabled while tests run so rows are not changed under the running
    ''' tasks. Errors from the tests are swallowed, and the buttons, label and cursor are restored
    ''' afterwards regardless of selection.
    ''' </summary>
    Private Async Sub cmdTestServers_Click(sender As Object, e As EventArgs) Handles cmdTestServers.Click
        Cursor = Cursors.WaitCursor
        lblQueryingServer.Visible = True
        lblQueryingServer.Invalidate()
        cmdEditHardware.Enabled = False
        cmdRemoveHardware.Enabled = False
        Try
            Await TestServersAsync()
        Catch ex As Exception
        End Try
        lblQueryingServer.Visible = False
        cmdEditHardware.Enabled = True
        cmdRemoveHardware.Enabled = True
        Cursor = Cursors.Default
    End Sub
    ''' <summary>
    ''' Marks each row "Pending..." and starts one Task.Run per server, so all servers are probed in
    ''' parallel. Each task updates its own row through BeginInvoke, and the method completes when
    ''' all tasks have finished.
    ''' </summary>
    Private Async Function TestServersAsync() As Task
        Dim tasks As New List(Of Task)
        For Each it As ListViewItem In lvwHardwareServers.Items
            ' The form may be closing; invoking on a disposed form would throw.
            If Not IsDisposed Then
                Invoke(
                    Sub()
                        it.ImageIndex = -1
                        it.SubItems(2).Text = "Pending..."
                    End Sub
                )
            End If
            Dim server As ServerInfo = TryCast(it.Tag, ServerInfo)
            tasks.Add(Task.Run(
                Async Function()
                    ' Each task receives its own row and server. An Unavailable result leaves the
                    ' row showing "Pending...".
                    Dim result As HardwareLineTestEnum = Await TestServerAsync(server, it)
                    ' The form may have closed during the probe, in which case the row update is
                    ' dropped.
                    If Not IsDisposed Then
                        BeginInvoke(
                            Sub()
                                Select Case result
                                    Case HardwareLineTestEnum.Ok
                                        it.ImageIndex = 1
                                        it.SubItems(2).Text = "OK"
                                    Case HardwareLineTestEnum.Timeout
                                        it.ImageIndex = 2
                                        it.SubItems(2).Text = "Timed out"
                                    Case HardwareLineTestEnum.ConnectionError
                                        it.ImageIndex = 2
                                        it.SubItems(2).Text = "Unreachable"
                                    Case HardwareLineTestEnum.Unavailable
                                End Select
                            End Sub
                        )
                    End If
                End Function
            ))
        Next
        Await Task.WhenAll(tasks.ToArray())
    End Function
    ''' <summary>
    ''' Returns ConnectionError for a row without a ServerInfo. Otherwise it connects with a new
    ''' Connection on a separate task and waits up to 5 seconds: Ok when Connect returns OK,
    ''' ConnectionError for any other code or an exception, and Timeout when the task has not
    ''' finished.
    ''' </summary>
    Private Async Function TestServerAsync(server As ServerInfo, it As ListViewItem) As Task(Of HardwareLineTestEnum)
        Dim result As HardwareLineTestEnum
        Dim t1 As Task
        Dim connResult As HardwareReturnCodeEnum
        Dim bCompleted As Boolean
        If server Is Nothing Then
            Return HardwareLineTestEnum.ConnectionError
        End If
        ___BRDebug.EnterMethod(DebugMode.Normal)
        ' Yields once, so the method hands a task back to its caller before the blocking wait
        ' below.
        Await Task.Delay(1)
        connResult = HardwareReturnCodeEnum.CommunicationError
        bCompleted = False
        t1 = Task.Run(
            Sub()
                Try
                    ' Each probe uses a fresh Connection named with a new GUID and no line
                    ' subscriptions, since only reachability is tested. A successful connection is
                    ' closed again straight away.
                    Dim conn As New Connection(Guid.NewGuid.ToString)
                    conn.AutoSubscribeToLines = False
                    conn.Server = server
                    connResult = conn.Connect()
                    If connResult = HardwareReturnCodeEnum.OK Then
                        conn.Disconnect()
                    End If
                Catch ex As Exception
                    connResult = HardwareReturnCodeEnum.CommunicationError
                    ___BRDebug.Append(ex.Message, DebugMode.Normal, DebugIndent.None)
                End Try
                ' Set last, after connResult, so a True here means connResult holds the final
                ' outcome.
                bCompleted = True
            End Sub
        )
        ' Blocks this thread for up to 5000 ms. bCompleted tells a finished probe from a timed-out
        ' one, and a probe still running after that continues in the background with its result
        ' ignored.
        System.Threading.Tasks.Task.WaitAll({t1}, 5000)
        If bCompleted Then
            Select Case connResult
                Case HardwareReturnCodeEnum.OK
                    result = HardwareLineTestEnum.Ok
                Case Else
                    result = HardwareLineTestEnum.ConnectionError
            End Select
        Else
            result = HardwareLineTestEnum.Timeout
        End If
        ___BRDebug.ExitMethod(DebugMode.Normal)
        Return result
    End Function
End Class
