Imports System.IO
Imports GaldeLio.MLCore5
Imports GaldeLio.HardwareServiceCore5

' The window's entries (a new Log or an existing one), the filling of its controls, the save, and the
' handlers and helpers that the handlers of the other frmStream files call.
Partial Public Class frmStream
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The code the system gives when it cannot do what is asked, here: share a folder off Windows.
    ''' </summary>
    Private Const ErrorNotSupported As Integer = 50

    ''' <summary>
    ''' Nothing here sets mStream; LoadDetails or NewLog must run before the window is used, since
    ''' they set mStream and fill the controls from it.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' The log the window edits or creates.
    ''' </summary>
    Public ReadOnly Property Stream As UIStream
        Get
            Return mStream
        End Get
    End Property

    ''' <summary>
    ''' Opens the window on an existing log.
    ''' </summary>
    Public Sub LoadDetails(logId As Integer)
        ' mLogId and mbIsNew steer SaveLog. mbIsNew is passed to Save, and it decides whether the
        ' catalogue entry is added or renamed and whether the service hears of a new log or of
        ' changed settings.
        mLogId = logId
        mbIsNew = False
        mStream = New UIStream
        ' A failed load is reported but does not stop the window: ShowDetails still runs on
        ' whatever the UIStream holds.
        If Not mStream.Load(My.Application.GetDatabaseConnectionString(), logId) Then
            ___BRDebug.ReportError("loading the Log " & logId, mStream.LastError, True)
        End If
        ShowDetails()
        ' Only an existing log gets this check; NewLog does not call it.
        CheckLicenseForLogTypeChange()
    End Sub

    ''' <summary>
    ''' Opens the window on a new log of the type chosen in frmChooseLogType.
    ''' </summary>
    Public Sub NewLog(type As LoggingAudioFormat.StreamType)
        mLogId = 0
        mbIsNew = True
        ' The new GUID identifies the log before it has a database ID. mLogId stays 0 until
        ' SaveLog reads the ID back after the save.
        mStream = New UIStream(New MLCore5.Stream With {.StreamType = type, .GUID = Guid.NewGuid.ToString})
        ShowDetails()
    End Sub

    ''' <summary>
    ''' Tracks unsaved changes. cmdCancel_Click uses it to decide whether to ask before closing.
    ''' </summary>
    Private Property BeenEdited As Boolean
        Get
            Return mbEdited
        End Get
        Set(value As Boolean)
            ' Returning on an unchanged value keeps every keystroke handler from re-running
            ' EnableSaveButton.
            If value = mbEdited Then Return
            mbEdited = value
            ' Turning it on goes through EnableSaveButton rather than enabling the button
            ' directly, while clearing it disables Save outright.
            If mbEdited Then EnableSaveButton() Else cmdSave.Enabled = False
        End Set
    End Property

#Region " Load and save "

    ''' <summary>
    ''' Fills the controls from the log; the handlers that run meanwhile set the controls that depend on others.
    ''' </summary>
    Private Sub ShowDetails()
        ' While True, handlers that check it, such as chkArchiveFormat_CheckedChanged, skip the
        ' storage summary. The summary runs once after all controls are filled.
        mbLoading = True
        With mStream.BaseStream
            ' Only an existing log shows its name and database ID; a new one has neither yet.
            lblBannerText.Text = If(mbIsNew, "New Log", "Log Settings :: " & .Name)
            lblDBID.Text = If(mbIsNew, "", "ID: " & .ID)
            ' The folder and share name as loaded are kept so that SaveLog shares the folder again
            ' only when one of them changes.
            mOriginalDirectory = .RootDirectory
            mOriginalShareName = .ClientPath
            ' The four formats are edited in these fields rather than in controls, and SaveLog
            ' writes them back to the log.
            mProductionFormat = .ProductionFormat
            mStandardFormat = .StandardFormat
            mArchiveFormat = .ArchiveFormat
            mPreviewFormat = .PreviewFormat
            ShowProductionFormat()
            lblStandardFormat.Text = mStandardFormat.ToNiceString
            lblArchiveFormat.Text = mArchiveFormat.ToNiceString
            lblPreviewFormat.Text = mPreviewFormat.ToNiceString

            txtName.Text = .Name
            txtDescription.Text = .Description
            chkAutostart.Checked = .AutoStart
            txtArchiveFolder.Text = .RootDirectory
            txtNetworkShare.Text = .ClientPath

            ' A stage with 0 hours is off, so each box is ticked only for a positive period. The
            ' day and hour boxes are filled even for 0, so ticking a box later shows 0 days 0
            ' hours.
            chkStandardFormat.Checked = .StandardiseAfterHours > 0
            chkArchiveFormat.Checked = .ArchiveAfterHours > 0
            chkDeleteAudio.Checked = .DeleteAfterHours > 0
            ' Each stage's hours are split into days and hours, the reverse of HoursOf in SaveLog.
            ShowHours(.StandardiseAfterHours, txtStandardDays, txtStandardHours)
            ShowHours(.ArchiveAfterHours, txtArchiveDays, txtArchiveHours)
            ShowHours(.DeleteAfterHours, txtDeleteDays, txtDeleteHours)
            chkCreatePreviews.Checked = .CreatePreviews

            ' Setting either option button may raise CheckedChanged and run ShowSourceType now.
            ' ShowSourceType is also called once below in any case.
            optSoundcard.Checked = (.StreamType = LoggingAudioFormat.StreamType.Soundcard)
            optNetStream.Checked = (.StreamType = LoggingAudioFormat.StreamType.NetworkStream)
            If optSoundcard.Checked Then
                ' For a sound card the stored value is a device ID, found in the device list or
                ' added as unknown. For a stream it is the URL itself.
                ListDevices(.DeviceIDOrURL)
            Else
                txtURL.Text = .DeviceIDOrURL
            End If
            ' Channel values are taken as counting from 1, so the value 1 selects index 0; SaveLog
            ' adds the 1 back.
            cboRecordChannels.SelectedIndex = CInt(.AudioChannels) - 1
            chkMetadata.Checked = .CaptureMetadata
            txtMetadataFormat.Text = .MetadataFormat
            lstMetadataFields.Items.Clear()
            ' Fields are stored as one comma-separated string and split into one list item each.
            ' An empty value falls back to the two stream fields, and SaveLog joins the items back
            ' with commas.
            lstMetadataFields.Items.AddRange(If(.MetadataFields = "", "StreamTitle,StreamUrl", .MetadataFields).Split(","c))
            chkOnlyLogMetadataOnChange.Checked = .OnlyLogMetadataOnChange

            ' Each line subscription of each connection becomes one row with eight blank columns
            ' for ShowHardwareLine to fill. The subscription object itself becomes the row's tag.
            lvwHardware.Items.Clear()
            If .Hardware IsNot Nothing Then
                For Each conn In .Hardware.Connections
                    For Each lineSub In conn.LineConnections
                        lvwHardware.Items.Add(ShowHardwareLine(New ListViewItem({"", "", "", "", "", "", "", ""}), lineSub))
                    Next
                Next
            End If

            chkSilenceDetection.Checked = .EnableSilenceDetector
            tbSilenceVolumeThreshold.Value = .SilenceVolumePercent
            txtSilenceStartTrigger.Text = CStr(.SilenceStartTriggerSec)
            txtSilenceEndTrigger.Text = CStr(.SilenceEndTriggerSec)
            ' The silent-channel count also counts from 1, matching SelectedIndex + 1 in SaveLog.
            cboSilentChannels.SelectedIndex = .SilenceDetectorChannels - 1
            chkPulseHardwareLine.Checked = .PulseHardwareLine
            txtPulseSilenceAlarm.Text = CStr(.PulseHardwareSs)
            lblPulseHardwareServer.Text = .PulseHardwareServerName
            lblPulseDeviceId.Text = .PulseDeviceName
            lblPulseHardwareLine.Text = .PulseHardwareLineName
            chkSendSilenceAlarmEmail.Checked = .SilenceAlarmSendEmail
            txtSilenceAlarmEmail.Text = .SilenceAlarmSendEmailTo
            chkSendSilenceAlarmAdmin.Checked = .SilenceSendAdminEmail

            chkListenNowPlaying.Checked = .ImportNowPlaying
            txtNowPlayingPort.Text = CStr(.NowPlayingPort)
            chkEnableDAB.Checked = .DABEnabled
            txtDABPort.Text = CStr(.DABPort)
            txtDABServiceName.Text = .DABServiceName
            txtDABServicePassword.Text = .DABServicePass
            chkDABPassThru.Checked = .DABPassThruEnabled
            txtDABPassThroughIP.Text = .DABPassThruAddress
            txtDABPassThroughPort.Text = CStr(.DABPassThruPort)
            txtDABPassThroughServiceName.Text = .DABPassThruServiceName
            txtDABPassThroughServicePassword.Text = .DABPassThruServicePass
            chkSendDABLateEmail.Checked = .DABSendLateEmail
            ' The frequency is kept as a TimeSpan but edited in whole minutes. CInt rounds a half
            ' to the even number, so 90.5 minutes shows as 90.
            txtDABLateEmailFrequency.Text = CStr(CInt(.DABEmailFrequency.TotalMinutes))
            chkImportTwitter.Checked = .CaptureTweets
            txtTwitterAccounts.Text = .CaptureTwitterAccounts
            chkImportEPG.Checked = .EpgImportEnabled
            txtEPGPort.Text = CStr(.EpgPort)
            chkLateEPGEmail.Checked = .EpgSendLateEmail
            txtLateEPGEmailMins.Text = CStr(.EpgLateEmailMins)
        End With

        ' A box that keeps its state raises no event, so each dependent set of controls is set once here.
        chkStandardFormat_CheckedChanged(Me, EventArgs.Empty)
        ' Each of these handlers sets BeenEdited to True, which is why BeenEdited is cleared again
        ' at the end.
        chkArchiveFormat_CheckedChanged(Me, EventArgs.Empty)
        chkDeleteAudio_CheckedChanged(Me, EventArgs.Empty)
        chkCreatePreviews_CheckedChanged(Me, EventArgs.Empty)
        ' Source, DAB, EPG and hardware controls are set through helper methods rather than box
        ' handlers, for the same reason.
        ShowSourceType()
        chkMetadata_CheckedChanged(Me, EventArgs.Empty)
        chkSilenceDetection_CheckedChanged(Me, EventArgs.Empty)
        chkListenNowPlaying_CheckedChanged(Me, EventArgs.Empty)
        EnableDabControls()
        chkImportTwitter_CheckedChanged(Me, EventArgs.Empty)
        EnableEpgControls()
        EnableHardwareButtons()
        ' mbLoading is cleared before the summary so the summary actually runs, and BeenEdited is
        ' cleared last because the handlers above all set it.
        mbLoading = False
        ShowSizeAndTimeSummary()
        BeenEdited = False
    End Sub

    ''' <summary>
    ''' Splits a period in hours into whole days and the hours left over: 50 hours shows as 2 days
    ''' and 2 hours.
    ''' </summary>
    Private Sub ShowHours(hours As Integer, txtDays As TextBox, txtHours As TextBox)
        txtDays.Text = CStr(hours \ 24)
        txtHours.Text = CStr(hours Mod 24)
    End Sub

    ''' <summary>
    ''' Reverse of ShowHours. Val reads the leading number and gives 0 for blank or non-numeric
    ''' text, so 2 days and 2 hours give 50. Hours above 23 are accepted: 1 day 30 hours gives 54.
    ''' </summary>
    Private Function HoursOf(txtDays As TextBox, txtHours As TextBox) As Integer
        Return CInt(Val(txtDays.Text)) * 24 + CInt(Val(txtHours.Text))
    End Function

    ''' <summary>
    ''' A log's folder must be a full path; a relative one would depend on the folder each program starts in.
    ''' </summary>
    Private Function IsValidLogFolder(folder As String) As Boolean
        ' Rejects blank text, any character listed by Path.GetInvalidPathChars, and unrooted
        ' paths. For example, D:\Logs passes and Logs fails.
        Return folder.Trim <> "" AndAlso folder.IndexOfAny(Path.GetInvalidPathChars) < 0 AndAlso Path.IsPathRooted(folder)
    End Function

    ''' <summary>
    ''' Checks the entries, saves the log and tells the service; False when something stopped it.
    ''' </summary>
    Private Function SaveLog() As Boolean
        ' problem holds the first failing check. The ElseIf chain stops at the first failure, so
        ' the user sees one message at a time.
        Dim problem As String = ""
        ' The trimmed folder is both checked and stored, so spaces around it never reach the log.
        Dim folder = txtArchiveFolder.Text.Trim
        If txtName.Text.Trim = "" Then
            problem = "You must enter a name for the Log."
        ElseIf Not IsValidLogFolder(folder) Then
            ' Besides the message, the marker next to the folder box shows which entry failed.
            lblInvalidLogDir.Visible = True
            problem = "You must enter the full path of the folder that the Log records into."
        ElseIf optSoundcard.Checked AndAlso cboSourceDevice.SelectedItem Is Nothing Then
            problem = "You must choose the sound card that the Log records from."
        ElseIf optNetStream.Checked AndAlso txtURL.Text.Trim = "" Then
            problem = "You must enter the URL of the stream that the Log records."
        Else
            ' Each port is checked only when its feature is on, and the pass-through port only
            ' when DAB is on as well, as in EnableDabControls. 0, 70000 and abc all fail, abc
            ' because Val gives 0. 8080x passes as 8080, because Val stops at the x.
            Dim ports As (Used As Boolean, Box As TextBox, Name As String)() = {(chkEnableDAB.Checked, txtDABPort, "DAB"),
                (chkEnableDAB.Checked AndAlso chkDABPassThru.Checked, txtDABPassThroughPort, "DAB pass-through"),
                (chkImportEPG.Checked, txtEPGPort, "EPG"), (chkListenNowPlaying.Checked, txtNowPlayingPort, "Now Playing")}
            For Each port In ports
                If port.Used AndAlso (Val(port.Box.Text) < 1 OrElse Val(port.Box.Text) > 65535) Then
                    problem = "The " & port.Name & " port must be a number from 1 to 65535."
                    Exit For
                End If
            Next
        End If
        ' The folder is created only after every other check has passed, so a rejected form leaves
        ' no new folder. A failure to create it goes through the same message path.
        If problem = "" AndAlso Not Directory.Exists(folder) Then
            Try
                Directory.CreateDirectory(folder)
            Catch ex As Exception
                lblInvalidLogDir.Visible = True
                ' StrDup(2, NewLine) puts a blank line between the sentence and the system's
                ' message.
                problem = "The folder '" & folder & "' could not be created:" & StrDup(2, Environment.NewLine) & ex.Message
            End Try
        End If
        If problem <> "" Then
            MsgBox(problem, MsgBoxStyle.Exclamation, My.Application.Info.Title)
            Return False
        End If
        ' The address check only warns. It runs only when the silence alarm mail is in use, and
        ' the user may still save.
        If chkSilenceDetection.Checked AndAlso chkSendSilenceAlarmEmail.Checked AndAlso Not (New RegexUtils).IsValidEmail(txtSilenceAlarmEmail.Text) Then
            If MsgBox("The silence alarm e-mail address may be invalid." & StrDup(2, Environment.NewLine) & "Save anyway ?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, My.Application.Info.Title) = MsgBoxResult.No Then Return False
        End If

        ' The name before editing is kept, to decide after the save whether the catalogue entry
        ' must be renamed.
        Dim oldName As String = mStream.BaseStream.Name
        ' Every control is copied back onto BaseStream, the reverse of ShowDetails; the pulse line
        ' fields were already written there by cmdChangePulseHardwareLine_Click.
        With mStream.BaseStream
            .Name = txtName.Text.Trim
            .Description = txtDescription.Text
            .AutoStart = chkAutostart.Checked
            .RootDirectory = folder
            .ClientPath = txtNetworkShare.Text.Trim
            .ProductionFormat = mProductionFormat
            .StandardFormat = mStandardFormat
            .ArchiveFormat = mArchiveFormat
            .PreviewFormat = mPreviewFormat
            .CreatePreviews = chkCreatePreviews.Checked
            ' An unticked stage stores 0 hours, which ShowDetails reads as off, whatever its day
            ' and hour boxes hold.
            .StandardiseAfterHours = If(chkStandardFormat.Checked, HoursOf(txtStandardDays, txtStandardHours), 0)
            .ArchiveAfterHours = If(chkArchiveFormat.Checked, HoursOf(txtArchiveDays, txtArchiveHours), 0)
            .DeleteAfterHours = If(chkDeleteAudio.Checked, HoursOf(txtDeleteDays, txtDeleteHours), 0)
            .StreamType = If(optSoundcard.Checked, LoggingAudioFormat.StreamType.Soundcard, LoggingAudioFormat.StreamType.NetworkStream)
            ' Device list items are pairs of ID and name, so Key is the stored device ID. The
            ' check above ensures a sound card log has a selection here.
            .DeviceIDOrURL = If(optSoundcard.Checked, DirectCast(cboSourceDevice.SelectedItem, KeyValuePair(Of String, String)).Key, txtURL.Text.Trim)
            ' The reverse of the SelectedIndex set in ShowDetails: index 0 stores channel value 1.
            .AudioChannels = CType(cboRecordChannels.SelectedIndex + 1, LogChannels)
            ' Metadata is stored as captured only for a network stream, even if its box stayed
            ' ticked for a sound card.
            .CaptureMetadata = optNetStream.Checked AndAlso chkMetadata.Checked
            .MetadataFormat = txtMetadataFormat.Text
            .MetadataFields = String.Join(",", lstMetadataFields.Items.Cast(Of String))
            .OnlyLogMetadataOnChange = chkOnlyLogMetadataOnChange.Checked
            ' The hardware is rebuilt from the list rows in their order, not taken from what was
            ' loaded.
            .Hardware = HardwareOfList()
            .EnableSilenceDetector = chkSilenceDetection.Checked
            .SilenceVolumePercent = tbSilenceVolumeThreshold.Value
            .SilenceStartTriggerSec = CInt(Val(txtSilenceStartTrigger.Text))
            .SilenceEndTriggerSec = CInt(Val(txtSilenceEndTrigger.Text))
            .SilenceDetectorChannels = cboSilentChannels.SelectedIndex + 1
            .PulseHardwareLine = chkPulseHardwareLine.Checked
            .PulseHardwareSs = CInt(Val(txtPulseSilenceAlarm.Text))
            .SilenceAlarmSendEmail = chkSendSilenceAlarmEmail.Checked
            .SilenceAlarmSendEmailTo = txtSilenceAlarmEmail.Text.Trim
            .SilenceSendAdminEmail = chkSendSilenceAlarmAdmin.Checked
            .ImportNowPlaying = chkListenNowPlaying.Checked
            .NowPlayingPort = CInt(Val(txtNowPlayingPort.Text))
            .DABEnabled = chkEnableDAB.Checked
            .DABPort = CInt(Val(txtDABPort.Text))
            .DABServiceName = txtDABServiceName.Text
            .DABServicePass = txtDABServicePassword.Text
            .DABPassThruEnabled = chkDABPassThru.Checked
            .DABPassThruAddress = txtDABPassThroughIP.Text.Trim
            .DABPassThruPort = CInt(Val(txtDABPassThroughPort.Text))
            .DABPassThruServiceName = txtDABPassThroughServiceName.Text
            .DABPassThruServicePass = txtDABPassThroughServicePassword.Text
            .DABSendLateEmail = chkSendDABLateEmail.Checked
            ' Val allows fractions here: 2.5 minutes becomes a TimeSpan of 150 seconds.
            .DABEmailFrequency = TimeSpan.FromMinutes(Val(txtDABLateEmailFrequency.Text))
            .CaptureTweets = chkImportTwitter.Checked
            .CaptureTwitterAccounts = txtTwitterAccounts.Text
            .EpgImportEnabled = chkImportEPG.Checked
            .EpgPort = CInt(Val(txtEPGPort.Text))
            .EpgSendLateEmail = chkLateEPGEmail.Checked
            .EpgLateEmailMins = CInt(Val(txtLateEPGEmailMins.Text))
        End With

        ' The save runs on the window's thread, so Refresh paints the saving label at once;
        ' otherwise it would not appear until the save returned.
        Me.Cursor = Cursors.WaitCursor
        lblSaving.Visible = True
        lblSaving.Refresh()
        ' Finally restores the cursor and hides the label on every path, including the early
        ' Return after a failed save.
        Try
            If Not mStream.Save(My.Application.GetDatabaseConnectionString(), mbIsNew) Then
                MsgBox("The Log could not be saved:" & StrDup(2, Environment.NewLine) & mStream.LastError, MsgBoxStyle.Exclamation, My.Application.Info.Title)
                Return False
            End If
            ' A new log only gets its database ID from Save, and the service calls below use it.
            mLogId = mStream.BaseStream.ID

            ' The folder is shared only when a share name is set and either the name or the folder
            ' differs from the last saved values. Saving again without changing them does not
            ' share again.
            If mStream.BaseStream.ClientPath <> "" AndAlso (mStream.BaseStream.ClientPath <> mOriginalShareName OrElse folder <> mOriginalDirectory) Then
                Dim resultCode As Integer = CreateNetReadOnlyEveryoneShare(folder, mStream.BaseStream.ClientPath, "Myriad Logging v5 Audio")
                ' 0 and 2 (name already shared) both count as success. Any other code, including
                ' ErrorNotSupported off Windows, is shown, but the save stands and the method
                ' still returns True.
                If resultCode <> 0 AndAlso resultCode <> 2 Then
                    MsgBox(String.Format("Error code {0}:{1}The directory '{2}' could not be shared.{1}This Log will not be available in Myriad Logging " +
                                         "Playback until this directory is shared with the name '{3}'.", resultCode, Environment.NewLine, folder, mStream.BaseStream.ClientPath),
                           MsgBoxStyle.Exclamation, My.Application.Info.Title)
                End If
            End If
            ' A new log gets a catalogue entry. An existing log's entry is updated only when its
            ' name changed.
            If mbIsNew Then
                AddToDefaultCatalogueFile()
            ElseIf String.Compare(oldName, mStream.BaseStream.Name, True) <> 0 Then
                UpdateDefaultCatalogueFile(oldName)
            End If

            ' The service loads a new log; a changed one it stops, and its disk space check starts it again.
            Using comms As New CommsManager
                Dim wcfClient As IServiceEndpoint = Nothing
                ' If no client is obtained, the service is not told and no message is shown; the
                ' save still counts as done.
                If comms.GetGlobalClient(wcfClient) Then
                    Try
                        If mbIsNew Then wcfClient.NewLogCreated(mLogId) Else wcfClient.LogSettingsChanged(mLogId)
                    Catch ex As Exception
                        MsgBox("The Log was saved, but a communication failure occurred while telling the GaldeLio Myriad Logging v5 Recorder Service about it.", MsgBoxStyle.Exclamation, My.Application.Info.Title)
                    End Try
                End If
            End Using

            ' After a successful save the window treats the log as existing, so a second save
            ' updates it and compares the share against the values just saved.
            mbIsNew = False
            mOriginalDirectory = folder
            mOriginalShareName = mStream.BaseStream.ClientPath
            BeenEdited = False
            Return True
        Finally
            lblSaving.Visible = False
            Me.Cursor = Cursors.Default
        End Try
    End Function

    Private Sub cmdSave_Click(sender As Object, e As EventArgs) Handles cmdSave.Click
        ' Setting DialogResult closes the modal window. A failed save leaves it open, with its
        ' message already shown by SaveLog.
        If SaveLog() Then DialogResult = DialogResult.OK
    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) Handles cmdCancel.Click
        ' Without unsaved changes, nothing is asked or set here.
        If Not BeenEdited Then Return
        Select Case MsgBox("You have unsaved changes.  Do you want to save them ?", MsgBoxStyle.Question + MsgBoxStyle.YesNoCancel, My.Application.Info.Title)
            Case MsgBoxResult.Yes
                ' Yes closes only if the save succeeds. None keeps the window open so the user can
                ' change whatever stopped the save.
                DialogResult = If(SaveLog(), DialogResult.OK, DialogResult.None)
            Case MsgBoxResult.No
                DialogResult = DialogResult.Cancel
            Case MsgBoxResult.Cancel
                ' Cancel keeps the window open with the edits still in place.
                DialogResult = DialogResult.None
        End Select
    End Sub

    ''' <summary>
    ''' Shares the folder, read-only to everyone, under the name: 0 when it is shared, 2 when the name is shared
    ''' already, else the system's error code. Windows alone has these shares; elsewhere the answer is
    ''' ErrorNotSupported.
    ''' </summary>
    Private Function CreateNetReadOnlyEveryoneShare(path As String, shareName As String, remark As String) As Integer
        ' Off Windows NT this returns before allocating anything, so the Finally below has nothing
        ' to free.
        If Environment.OSVersion.Platform <> PlatformID.Win32NT Then Return ErrorNotSupported
        ' SHARE_INFO_2: name, type (disk), remark, permissions (read), no limit of users, users, path, password.
        Dim strings = {Runtime.InteropServices.Marshal.StringToHGlobalUni(shareName), Runtime.InteropServices.Marshal.StringToHGlobalUni(remark),
                       Runtime.InteropServices.Marshal.StringToHGlobalUni(path)}
        ' The three strings are unmanaged UTF-16 copies that must live until NetShareAdd returns.
        ' The Finally frees all three on every path, including an exception.
        Try
            ' The structure is built by hand as bytes, so its layout follows the pointer size of
            ' the running process.
            Dim fields As New List(Of Byte)
            ' Before each pointer, zeros pad the bytes to a multiple of the pointer size, as the
            ' native structure aligns its pointers. In a 64-bit process the name pointer (8) and
            ' type (4) reach 12, so 4 zeros come before the remark pointer. The whole structure
            ' ends at 56 bytes. In a 32-bit process no padding is needed and it is 32 bytes.
            Dim addPointer = Sub(p As IntPtr)
                                 While fields.Count Mod IntPtr.Size <> 0
                                     fields.Add(0)
                                 End While
                                 fields.AddRange(If(IntPtr.Size = 8, BitConverter.GetBytes(p.ToInt64), BitConverter.GetBytes(p.ToInt32)))
                             End Sub
            addPointer(strings(0))
            fields.AddRange(BitConverter.GetBytes(0UI))
            addPointer(strings(1))
            fields.AddRange(BitConverter.GetBytes(1UI))
            fields.AddRange(BitConverter.GetBytes(UInteger.MaxValue))
            fields.AddRange(BitConverter.GetBytes(0UI))
            addPointer(strings(2))
            addPointer(IntPtr.Zero)
            Dim parmErr As UInteger
            ' Level 2 matches the SHARE_INFO_2 layout built above, and a null server name means
            ' the local computer.
            Dim result = NativeMethods.NetShareAdd(Nothing, 2, fields.ToArray, parmErr)
            ' NERR_DuplicateShare
            If result = 2118 Then Return 2
            ' Any other nonzero code is passed through unchanged for SaveLog to show.
            Return CInt(result)
        Finally
            For Each p In strings
                Runtime.InteropServices.Marshal.FreeHGlobal(p)
            Next
        End Try
    End Function

#End Region

#Region " Source "

    ''' <summary>
    ''' Lists the capture devices, keeping the selected one (or the given ID) selected; a device that is not there
    ''' any more stays in the list under its ID.
    ''' </summary>
    Private Sub ListDevices(Optional deviceId As String = Nothing)
        ' With no ID given, the current selection is carried over, so refreshing the list when it
        ' opens keeps the user's choice.
        If deviceId Is Nothing AndAlso cboSourceDevice.SelectedItem IsNot Nothing Then deviceId = DirectCast(cboSourceDevice.SelectedItem, KeyValuePair(Of String, String)).Key
        ' DisplayMember Value shows the device name while Key keeps the ID.
        cboSourceDevice.DisplayMember = "Value"
        cboSourceDevice.Items.Clear()
        ' EnumerateCaptureDevices gives the count, and each device's ID and name are then read by
        ' index from 0.
        For i As Integer = 0 To ClientRecorder.EnumerateCaptureDevices() - 1
            cboSourceDevice.Items.Add(New KeyValuePair(Of String, String)(ClientRecorder.GetCaptureDeviceID(i), ClientRecorder.GetDeviceName(i)))
        Next
        ' With no ID to restore, whether Nothing or blank, the list is left with no selection.
        If String.IsNullOrEmpty(deviceId) Then Return
        ' IDs are matched without regard to case.
        Dim found = cboSourceDevice.Items.Cast(Of KeyValuePair(Of String, String)).Where(Function(d) String.Compare(d.Key, deviceId, True) = 0).ToList
        If found.Count = 0 Then
            ' A stored device that is no longer present is kept and labelled with its ID, so
            ' saving without touching the list keeps the log's device.
            cboSourceDevice.Items.Add(New KeyValuePair(Of String, String)(deviceId, "Unknown device: " & deviceId))
            cboSourceDevice.SelectedIndex = cboSourceDevice.Items.Count - 1
        Else
            cboSourceDevice.SelectedItem = found(0)
        End If
    End Sub

    Private Sub cboSourceDevice_DropDown(sender As Object, e As EventArgs) Handles cboSourceDevice.DropDown
        ' The list is read again each time it drops down, so devices added since the window opened
        ' appear.
        ListDevices()
    End Sub

    Private Sub optSoundcard_CheckedChanged(sender As Object, e As EventArgs) Handles optSoundcard.CheckedChanged
        ' Switching the source raises this on both option buttons, so ShowSourceType runs twice;
        ' the second run gives the same result.
        ShowSourceType()
    End Sub

    Private Sub optNetStream_CheckedChanged(sender As Object, e As EventArgs) Handles optNetStream.CheckedChanged
        ShowSourceType()
    End Sub

    ''' <summary>
    ''' A sound card log records a device, an internet log a URL; only a stream has metadata.
    ''' </summary>
    Private Sub ShowSourceType()
        fraSourceDevice.Visible = optSoundcard.Checked
        fraSourceURL.Visible = optNetStream.Checked
        fraMetadata.Enabled = optNetStream.Checked
        ' The device list is filled the first time the sound card source is shown, not when the
        ' window opens.
        If optSoundcard.Checked AndAlso cboSourceDevice.Items.Count = 0 Then ListDevices()
        ' This also runs during ShowDetails; ShowDetails clears BeenEdited at its end.
        BeenEdited = True
    End Sub

    Private Sub txtURL_GotFocus(sender As Object, e As EventArgs) Handles txtURL.GotFocus
        ' BeginInvoke runs SelectAll after the focus change has been handled. Run directly, the
        ' click that gave focus would place the caret and drop the selection.
        Me.BeginInvoke(New Action(Sub()
                                      Me.txtURL.SelectAll()
                                  End Sub))
    End Sub

    Private Sub txtURL_TextChanged(sender As Object, e As EventArgs) Handles txtURL.TextChanged
        ' Testing needs a URL. The metadata query also needs metadata turned on, the same rule as
        ' in chkMetadata_CheckedChanged.
        cmdTest.Enabled = (txtURL.Text.Trim <> "")
        cmdNetMetadataQuery.Enabled = chkMetadata.Checked AndAlso cmdTest.Enabled
        BeenEdited = True
    End Sub

    ''' <summary>
    ''' Tests the stream as the recorder will open it, waiting at most ten seconds.
    ''' </summary>
    Private Async Sub cmdTest_Click(sender As Object, e As EventArgs) Handles cmdTest.Click
        ' Being Async, the handler returns to the message loop at the Await, so the window stays
        ' responsive while the test runs on a pool thread.
        Me.Cursor = Cursors.WaitCursor
        ' The URL is read once on the window's thread, since TestUrl runs on a pool thread and
        ' must not touch controls.
        Dim url As String = txtURL.Text.Trim
        Dim test = Task.Run(Function() TestUrl(url, False))
        ' WhenAny returns whichever finishes first. A test that outlasts the 10000 ms delay keeps
        ' running in the background, and its result is never shown.
        Dim finished As Boolean = (Await Task.WhenAny(test, Task.Delay(10000)) Is test)
        Me.Cursor = Cursors.Default
        If Not finished Then
            MsgBox("The URL test timed out after 10 seconds.", MsgBoxStyle.Information, My.Application.Info.Title)
        ElseIf test.Result <> 0 Then
            ' The capture engine turns a nonzero code into text with GetErrorDescription.
            MsgBox(String.Format("The URL '{0}' could not be opened due to the following error:{1}{1}{2}", url, Environment.NewLine, ClientRecorder.GetErrorDescription(test.Result)), MsgBoxStyle.Exclamation, My.Application.Info.Title)
        Else
            MsgBox(String.Format("The URL '{0}' was opened, and its audio can be recorded.", url), MsgBoxStyle.Information, My.Application.Info.Title)
        End If
    End Sub

    ''' <summary>
    ''' Opens the stream through the capture engine as a recorder does and closes it again: 0 when that worked,
    ''' else the engine's error code. The engine takes the stream's metadata from the same connection as its
    ''' audio, so a metadata query (metadataOnly) tests the same connection. Log ID 0 is no log's, so the test
    ''' reaches no recorder's messages.
    ''' </summary>
    Private Function TestUrl(url As String, metadataOnly As Boolean) As Integer
        ' Every test uses the same folder under the user's temp path.
        Dim folder As String = Path.Combine(Path.GetTempPath, "MLRecorderUrlTest")
        ' The recorder goes into the window's field, so each test replaces the one before.
        mclsMFRecorder = New ClientRecorder(folder)
        Try
            ' Initialise gives 0 on success, else the engine's error code. Only the URL comes from
            ' the user; format, channels and frequency are fixed.
            Return mclsMFRecorder.Initialise(0, LoggingAudioFormat.StreamType.NetworkStream, url, LoggingAudioFormat.FileFormat.WAV,
                                             LogChannels.Both, LoggingAudioFormat.AudioFrequency.Hz44100, mStream.BaseStream.Name, folder, 0)
        Finally
            ' Terminate runs in Finally, so the stream is closed even when Initialise throws.
            mclsMFRecorder.Terminate()
        End Try
    End Function

    Private Sub chkMetadata_CheckedChanged(sender As Object, e As EventArgs) Handles chkMetadata.CheckedChanged
        ' The format, the field list and the only-on-change box all follow the metadata box.
        For Each ctl As Control In {lblMetadataFormat, txtMetadataFormat, lblMetadataItems, lstMetadataFields, chkOnlyLogMetadataOnChange}
            ctl.Enabled = chkMetadata.Checked
        Next
        ' The query button also needs a URL, matching txtURL_TextChanged.
        cmdNetMetadataQuery.Enabled = chkMetadata.Checked AndAlso txtURL.Text.Trim <> ""
        BeenEdited = True
    End Sub

    ''' <summary>
    ''' Wraps the selected field in percent signs, the placeholder form used in the metadata format:
    ''' StreamTitle becomes %StreamTitle%. With no selection the result is empty, which the callers
    ''' treat as nothing to do.
    ''' </summary>
    Private Function SelectedMetadataField() As String
        If lstMetadataFields.SelectedItem Is Nothing Then Return ""
        Return "%" & CStr(lstMetadataFields.SelectedItem) & "%"
    End Function

    Private Sub InsertMetadataField()
        If SelectedMetadataField() = "" Then Return
        ' SelectedText replaces the selected text in the format box, or inserts at the caret when
        ' nothing is selected.
        txtMetadataFormat.SelectedText = SelectedMetadataField()
        txtMetadataFormat.Focus()
    End Sub

    Private Sub lstMetadataFields_KeyUp(sender As Object, e As KeyEventArgs) Handles lstMetadataFields.KeyUp
        ' Ctrl+C copies the placeholder, and Enter inserts it, the same as a double-click.
        If e.Control AndAlso e.KeyCode = Keys.C Then mnuCopyMetadata_Click(sender, e)
        If e.KeyCode = Keys.Enter Then InsertMetadataField()
    End Sub

    Private Sub lstMetadataFields_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles lstMetadataFields.MouseDoubleClick
        InsertMetadataField()
    End Sub

    ''' <summary>
    ''' The context menu acts on the field under the mouse.
    ''' </summary>
    Private Sub lstMetadataFields_MouseDown(sender As Object, e As MouseEventArgs) Handles lstMetadataFields.MouseDown
        ' Below the last item IndexFromPoint gives -1, which clears the selection, so the menu's
        ' copy then does nothing.
        If e.Button = MouseButtons.Right Then lstMetadataFields.SelectedIndex = lstMetadataFields.IndexFromPoint(e.Location)
    End Sub

    Private Sub mnuCopyMetadata_Click(sender As Object, e As EventArgs) Handles mnuCopyMetadata.Click
        ' The guard matters because Clipboard.SetText rejects an empty string.
        If SelectedMetadataField() <> "" Then Clipboard.SetText(SelectedMetadataField())
    End Sub

#End Region

#Region " General and storage "

    Private Sub txtName_TextChanged(sender As Object, e As EventArgs) Handles txtName.TextChanged
        Me.BeenEdited = True
    End Sub

    Private Sub txtArchiveFolder_TextChanged(sender As Object, e As EventArgs) Handles txtArchiveFolder.TextChanged
        ' The warning shows only for text that is present and invalid. An empty box is flagged
        ' only when SaveLog runs.
        lblInvalidLogDir.Visible = (txtArchiveFolder.Text <> "" AndAlso Not IsValidLogFolder(txtArchiveFolder.Text))
        lblShareLogDir.Text = If(txtArchiveFolder.Text = "", "Share the folder as:", "Share '" & txtArchiveFolder.Text & "' as:")
        Me.BeenEdited = True
    End Sub

    Private Sub cmdDestDir_Click(sender As Object, e As EventArgs) Handles cmdDestDir.Click
        ' The browser starts at the current folder, or at mLargestDrive when the box is empty.
        dlgDestDir.SelectedPath = If(txtArchiveFolder.Text <> "", txtArchiveFolder.Text, mLargestDrive)
        If dlgDestDir.ShowDialog(Me) = DialogResult.OK Then
            txtArchiveFolder.Text = dlgDestDir.SelectedPath
            mbDirectoryBrowsed = True
        End If
    End Sub

    Private Sub chkArchiveFormat_CheckedChanged(sender As Object, e As EventArgs) Handles chkArchiveFormat.CheckedChanged
        ' Enables the archive format and its day and hour boxes together with the box.
        Dim controlsOn As Boolean = Me.chkArchiveFormat.Checked
        For Each ctl As Control In {lblArchiveFormat, cmdEditArchive, pnlArchiveFormatColour, lblConvertArchive, txtArchiveDays, lblArchiveDays, txtArchiveHours, lblArchiveHours}
            ctl.Enabled = controlsOn
        Next
        ' The summary is skipped while ShowDetails fills the controls; ShowDetails runs it once at
        ' its end.
        If (Me.mbLoading = False) Then Me.ShowSizeAndTimeSummary()
        Me.BeenEdited = True
    End Sub

    ''' <summary>
    ''' Asks for a format, starting from the current one; False when the user cancels.
    ''' </summary>
    Private Function GetStreamFormat(current As LoggingAudioFormat, ByRef result As LoggingAudioFormat, title As String) As Boolean
        ' Using disposes the dialog whether or not it was cancelled. On a cancel, result is left
        ' as the caller passed it.
        Using frm As New frmAudioFormat
            frm.Text = title
            frm.Format = current
            If frm.ShowDialog(Me) <> DialogResult.OK Then Return False
            result = frm.Format
            Return True
        End Using
    End Function

    Private Sub EditFormat(ByRef format As LoggingAudioFormat, lbl As Label, title As String)
        Dim newFormat As LoggingAudioFormat = Nothing
        If GetStreamFormat(format, newFormat, title) Then
            ' Compared before the assignment, so pressing OK without changing the format refreshes
            ' the labels but leaves BeenEdited as it was.
            Dim changed As Boolean = Not format.Equals(newFormat)
            ' format is ByRef, so this writes straight into the field passed in, for example
            ' mStandardFormat.
            format = newFormat
            lbl.Text = format.ToNiceString
            Me.ShowSizeAndTimeSummary()
            If changed Then Me.BeenEdited = True
        End If
    End Sub

    Private Sub cmdEditProduction_Click(sender As Object, e As EventArgs) Handles cmdEditProduction.Click
        EditFormat(mProductionFormat, lblProductionFormat, "Production Format")
        ' EditFormat updates only the one label, so the production breakdown labels are refreshed
        ' here.
        ShowProductionFormat()
    End Sub

    Private Sub cmdEditStandard_Click(sender As Object, e As EventArgs) Handles cmdEditStandard.Click
        EditFormat(mStandardFormat, lblStandardFormat, "Standard Format")
    End Sub

    Private Sub cmdEditArchive_Click(sender As Object, e As EventArgs) Handles cmdEditArchive.Click
        EditFormat(mArchiveFormat, lblArchiveFormat, "Archive Format")
    End Sub

    Private Sub ShowProductionFormat()
        lblProductionFormat.Text = mProductionFormat.ToNiceString
        lblFormatFormat.Text = mProductionFormat.Format.ToString
        ' CInt of the frequency and bit values gives their numbers for the labels, such as 44100
        ' Hz.
        lblFormatFreq.Text = CInt(mProductionFormat.Frequency) & " Hz"
        lblFormatChannels.Text = mProductionFormat.Channels.ToString
        lblFormatSampleSize.Text = CInt(mProductionFormat.BitsPerSample) & " bit"
        lblFormatKbps.Text = CInt(mProductionFormat.BitRate) & " kbps"
    End Sub

    Private Function StorageFor(format As LoggingAudioFormat, hours As Integer) As StorageInfo
        ' Negative hours, which the differences in ShowSizeAndTimeSummary can produce, count as 0.
        hours = Math.Max(hours, 0)
        ' The byte count is given minutes (48 hours is 2880), and the time is kept in seconds
        ' (172800). The L makes the product Long so long periods cannot overflow Integer.
        Return New StorageInfo With {.DiskSpaceBytes = format.GetAudioFormatByteCount(hours * 60), .TimeSeconds = hours * 3600L}
    End Function

    ''' <summary>
    ''' Works out the disk space and time of each kind of audio as the Log panel does: each kind holds the audio
    ''' from the stage before until it is converted or deleted; previews are kept until the audio is deleted.
    ''' </summary>
    Private Sub ShowSizeAndTimeSummary()
        ' Unticked stages count as 0 hours, as in SaveLog.
        Dim standardHours As Integer = If(chkStandardFormat.Checked, HoursOf(txtStandardDays, txtStandardHours), 0)
        Dim archiveHours As Integer = If(chkArchiveFormat.Checked, HoursOf(txtArchiveDays, txtArchiveHours), 0)
        Dim deleteHours As Integer = If(chkDeleteAudio.Checked, HoursOf(txtDeleteDays, txtDeleteHours), 0)

        ' Production audio lasts until it is standardised, or until it is deleted when there is no
        ' standard stage. With standard 24, archive 168 and delete 720 hours, production covers 24
        ' hours.
        mProductionInfo = StorageFor(mProductionFormat, If(standardHours > 0, standardHours, deleteHours))
        ' Standard audio lasts from standardising until archiving, or until deletion without an
        ' archive stage: 168 - 24 = 144 in the example. With neither archive nor delete the
        ' difference is negative and StorageFor counts 0.
        mStandardInfo = StorageFor(mStandardFormat, If(standardHours > 0, If(archiveHours > 0, archiveHours, deleteHours) - standardHours, 0))
        ' Archive audio counts only when both archiving and deletion are on: 720 - 168 = 552 in
        ' the example. Audio that is never deleted counts 0.
        mArchiveInfo = StorageFor(mArchiveFormat, If(archiveHours > 0 AndAlso deleteHours > 0, deleteHours - archiveHours, 0))
        ' Previews are kept for the whole life of the audio, 720 hours in the example, and count 0
        ' when the audio is never deleted.
        mPreviewInfo = StorageFor(mPreviewFormat, If(chkCreatePreviews.Checked, deleteHours, 0))

        ' Time leaves out previews, which cover the same audio; disk space includes them. In the
        ' example the time is 24 + 144 + 552 = 720 hours.
        Dim seconds As Long = mProductionInfo.TimeSeconds + mStandardInfo.TimeSeconds + mArchiveInfo.TimeSeconds
        lblTotalDiskSize.Text = ByteFormatter.FormatBytes(mProductionInfo.DiskSpaceBytes + mStandardInfo.DiskSpaceBytes + mArchiveInfo.DiskSpaceBytes + mPreviewInfo.DiskSpaceBytes)
        ' The seconds are split into days and remaining hours: 720 hours is 2592000 seconds, shown
        ' as 30 days 0 hours, and 50 hours shows as 2 days 2 hours.
        lblTotalDiskTime.Text = String.Format("{0} days {1} hours", seconds \ 86400, (seconds Mod 86400) \ 3600)
        lblSummaryTotals.Text = String.Format("Production {0}, Standard {1}, Archive {2}, Previews {3}{4}", ByteFormatter.FormatBytes(mProductionInfo.DiskSpaceBytes),
                                              ByteFormatter.FormatBytes(mStandardInfo.DiskSpaceBytes), ByteFormatter.FormatBytes(mArchiveInfo.DiskSpaceBytes),
                                              ByteFormatter.FormatBytes(mPreviewInfo.DiskSpaceBytes), If(deleteHours = 0, ". The audio is never deleted.", ""))
        ' Invalidate makes both bars repaint from the m*Info fields just set.
        pnlDiskSpaceSize.Invalidate()
        pnlDiskSpaceTime.Invalidate()
    End Sub

    ''' <summary>
    ''' Draws the parts side by side, each as wide as its share of the whole, in its format's colour.
    ''' </summary>
    Private Sub DrawStorageBar(pnl As Panel, g As Graphics, parts As IEnumerable(Of Tuple(Of Long, Color)))
        Dim total As Long = parts.Sum(Function(p) p.Item1)
        ' A total of 0 draws nothing and avoids dividing by zero.
        If total <= 0 Then Return
        Dim x As Single = 0
        For Each part In parts
            ' Each part's width is its share of the client width: parts of 3 and 1 on a 200-pixel
            ' panel give 150 and 50 pixels.
            Dim width As Single = CSng(pnl.ClientSize.Width * part.Item1 / total)
            Using brush As New SolidBrush(part.Item2)
                g.FillRectangle(brush, x, 0, width, pnl.ClientSize.Height)
            End Using
            ' x advances by each width, so the parts sit end to end from the left edge.
            x += width
        Next
    End Sub

    Private Sub pnlDiskSpaceSize_Paint(sender As Object, e As PaintEventArgs) Handles pnlDiskSpaceSize.Paint
        ' The parts are production, standard, archive and previews, in that order, each in the
        ' colour of its format's colour panel.
        DrawStorageBar(pnlDiskSpaceSize, e.Graphics, {Tuple.Create(mProductionInfo.DiskSpaceBytes, pnlProductionFormatColour.BackColor),
                                                      Tuple.Create(mStandardInfo.DiskSpaceBytes, pnlStandardFormatColour.BackColor),
                                                      Tuple.Create(mArchiveInfo.DiskSpaceBytes, pnlArchiveFormatColour.BackColor),
                                                      Tuple.Create(mPreviewInfo.DiskSpaceBytes, pnlPreviewFormatColour.BackColor)})
    End Sub

    ''' <summary>
    ''' Previews cover the same time as the audio, so the time bar leaves them out.
    ''' </summary>
    Private Sub pnlDiskSpaceTime_Paint(sender As Object, e As PaintEventArgs) Handles pnlDiskSpaceTime.Paint
        DrawStorageBar(pnlDiskSpaceTime, e.Graphics, {Tuple.Create(mProductionInfo.TimeSeconds, pnlProductionFormatColour.BackColor),
                                                      Tuple.Create(mStandardInfo.TimeSeconds, pnlStandardFormatColour.BackColor),
                                                      Tuple.Create(mArchiveInfo.TimeSeconds, pnlArchiveFormatColour.BackColor)})
    End Sub

    Private Sub tabMain_SelectedIndexChanged(sender As Object, e As EventArgs) Handles tabMain.SelectedIndexChanged
        ' Opening a tab refreshes what may be stale there: the storage summary, the status of the
        ' hardware lines, or the metadata tab's frame.
        Select Case tabMain.SelectedIndex
            Case TabStorageAndFormats
                ShowSizeAndTimeSummary()
            Case TabHardware
                CheckHardwareLines()
            Case TabMetadata
                ShowProOnlyFrame()
        End Select
    End Sub

#End Region

#Region " Silence detector "

    Private Sub chkSilenceDetection_CheckedChanged(sender As Object, e As EventArgs) Handles chkSilenceDetection.CheckedChanged
        ' All of these follow only the detection box. The pulse controls and the address box also
        ' depend on their own boxes, so they are set separately below.
        For Each ctl As Control In {tbSilenceVolumeThreshold, lblSilenceVolume, lblSilenceThreshold, lblVolumeBelow, lblVolumeAbove, txtSilenceStartTrigger, lblTriggerStart,
                                    txtSilenceEndTrigger, lblTriggerEnd, cboSilentChannels, lblSilentChannels, chkPulseHardwareLine, chkSendSilenceAlarmEmail, chkSendSilenceAlarmAdmin}
            ctl.Enabled = chkSilenceDetection.Checked
        Next
        EnablePulseControls()
        ' The address box needs both detection and the alarm e-mail box, the same rule as
        ' chkSendSilenceAlarmEmail_CheckedChanged.
        txtSilenceAlarmEmail.Enabled = chkSilenceDetection.Checked AndAlso chkSendSilenceAlarmEmail.Checked
        Me.BeenEdited = True
    End Sub

    Private Sub EnablePulseControls()
        For Each ctl As Control In {lblPulseSeconds, txtPulseSilenceAlarm, cmdChangePulseHardwareLine, lblHardwareServerCap, lblPulseHardwareServer, lblPulseDeviceCap,
                                    lblPulseDeviceId, lblHardwareLineCap, lblPulseHardwareLine, lblPulseLineColour, lblColour}
            ' The pulse controls need both the detection box and the pulse box.
            ctl.Enabled = chkSilenceDetection.Checked AndAlso chkPulseHardwareLine.Checked
        Next
    End Sub

    Private Sub chkPulseHardwareLine_CheckedChanged(sender As Object, e As EventArgs) Handles chkPulseHardwareLine.CheckedChanged
        EnablePulseControls()
        Me.BeenEdited = True
    End Sub

    Private Sub chkSendSilenceAlarmEmail_CheckedChanged(sender As Object, e As EventArgs) Handles chkSendSilenceAlarmEmail.CheckedChanged
        txtSilenceAlarmEmail.Enabled = chkSilenceDetection.Checked AndAlso chkSendSilenceAlarmEmail.Checked
        ' Focus moves to the address only when the box is usable.
        If txtSilenceAlarmEmail.Enabled Then txtSilenceAlarmEmail.Focus()
        Me.BeenEdited = True
    End Sub

    Private Sub chkSendSilenceAlarmAdmin_CheckedChanged(sender As Object, e As EventArgs) Handles chkSendSilenceAlarmAdmin.CheckedChanged
        Me.BeenEdited = True
    End Sub

    ''' <summary>
    ''' The line that the silence alarm pulses: an output line of a hardware server.
    ''' </summary>
    Private Sub cmdChangePulseHardwareLine_Click(sender As Object, e As EventArgs) Handles cmdChangePulseHardwareLine.Click
        ' The chosen line is written straight onto BaseStream. SaveLog copies no pulse line
        ' fields, so these values are what it saves.
        With mStream.BaseStream
            Using frm As New frmHardwareLine(HardwareServers(), True)
                ' A server ID of 0 or less means no pulse line has been chosen yet, and the picker
                ' then opens without one.
                If .PulseHardwareServerId > 0 Then
                    frm.ServerReference = .PulseHardwareServerId
                    frm.DeviceIndex = .PulseDeviceId
                    frm.DeviceName = .PulseDeviceName
                    frm.LineIndex = .PulseHardwareLineId
                    frm.LineName = .PulseHardwareLineName
                End If
                ' On a cancel nothing is written and BeenEdited is left as it was.
                If frm.ShowDialog(Me) <> DialogResult.OK Then Return
                .PulseHardwareServerId = frm.Server.Reference
                .PulseHardwareServerName = frm.Server.Description
                .PulseDeviceId = frm.DeviceIndex
                .PulseDeviceName = frm.DeviceName
                .PulseHardwareLineId = frm.LineIndex
                .PulseHardwareLineName = frm.LineName
                lblPulseHardwareServer.Text = .PulseHardwareServerName
                lblPulseDeviceId.Text = .PulseDeviceName
                lblPulseHardwareLine.Text = .PulseHardwareLineName
            End Using
        End With
        Me.BeenEdited = True
    End Sub

#End Region

#Region " Hardware lines and DAB "

    ''' <summary>
    ''' The hardware servers of the options, or Nothing (after telling the user) when there are none.
    ''' </summary>
    Private Function HardwareServers() As List(Of ServerInfo)
        Dim servers As List(Of ServerInfo) = Nothing
        Try
            ' The servers are read from the database on each call, so servers added in the Options
            ' window meanwhile appear.
            servers = New SQLDatabase(My.Application.GetDatabaseConnectionString()).GetHardwareServers()
        Catch ex As Exception
            ' A read error is reported and gives Nothing, the same answer as no servers, so
            ' callers need one check.
            ___BRDebug.ReportError("reading the hardware servers", ex, True)
            Return Nothing
        End Try
        If servers.Count = 0 Then
            MsgBox("There are no hardware servers yet. Add one in the Options window first.", MsgBoxStyle.Information, My.Application.Info.Title)
            Return Nothing
        End If
        Return servers
    End Function

    ''' <summary>
    ''' Shows the line in the row, by the column constants; the row's tag is the line.
    ''' </summary>
    Private Function ShowHardwareLine(itm As ListViewItem, lineSub As ClientLineSubscription) As ListViewItem
        ' A subscription's tag must be a HardwareLineUiInfo. PickHardwareLine gives a new line
        ' one, and the cast relies on that.
        Dim uiInfo = DirectCast(lineSub.Tag, SQLDatabase.HardwareLineUiInfo)
        itm.Tag = lineSub
        ' -1 removes any status icon. The status column is blanked until CheckHardwareLines
        ' answers.
        itm.ImageIndex = -1
        ' The first column, the item's own text, is the server's description.
        itm.Text = lineSub.Parent.Server.Description
        itm.SubItems(HardwareColumnDeviceName).Text = lineSub.DeviceName
        itm.SubItems(HardwareColumnLineIndex).Text = CStr(lineSub.DeviceLineIndex)
        itm.SubItems(HardwareColumnRemoteLineName).Text = lineSub.RemoteName
        itm.SubItems(HardwareColumnLocalLineName).Text = lineSub.LocalName
        itm.SubItems(HardwareColumnCaptureEnabled).Text = If(uiInfo.CaptureEnabled, "Yes", "No")
        itm.SubItems(HardwareColumnDisplayEnabled).Text = If(uiInfo.DisplayInPlaybackEnabled, "Yes", "No")
        itm.SubItems(HardwareColumnStatus).Text = ""
        Return itm
    End Function

    ''' <summary>
    ''' The lines of the list, one connection per server, each line's display index its place in the list.
    ''' </summary>
    Private Function HardwareOfList() As Connections
        ' Rows are grouped by server reference in list order: rows for servers A, B, A give two
        ' connections, with A holding two lines.
        Dim hw As New Connections
        For Each itm As ListViewItem In lvwHardware.Items
            Dim lineSub = DirectCast(itm.Tag, ClientLineSubscription)
            Dim conn = hw.Connections.FirstOrDefault(Function(c) c.Server.Reference = lineSub.Parent.Server.Reference)
            If conn Is Nothing Then
                ' A server's connection takes the ClientKey of the first row's connection for that
                ' server.
                conn = New Connection(lineSub.Parent.ClientKey) With {.Server = lineSub.Parent.Server}
                hw.Connections.Add(conn)
            End If
            ' Each subscription is moved onto the rebuilt connection, so the row tags now refer to
            ' the connections being saved.
            lineSub.Parent = conn
            ' The row's position is stored as its display index, so the order of the list is saved
            ' with the lines.
            DirectCast(lineSub.Tag, SQLDatabase.HardwareLineUiInfo).DisplayIndex = itm.Index
            conn.LineConnections.Add(lineSub)
        Next
        Return hw
    End Function

    ''' <summary>
    ''' Opens the line picker on the line (Nothing for a new one); the line as picked, or Nothing.
    ''' </summary>
    Private Function PickHardwareLine(lineSub As ClientLineSubscription) As ClientLineSubscription
        Dim servers = HardwareServers()
        If servers Is Nothing Then Return Nothing
        Using frm As New frmHardwareLine(servers, False)
            ' An existing line fills the picker. A new one starts as a blank subscription with its
            ' own UI info tag.
            If lineSub IsNot Nothing Then
                Dim uiInfo = DirectCast(lineSub.Tag, SQLDatabase.HardwareLineUiInfo)
                frm.ServerReference = lineSub.Parent.Server.Reference
                frm.DeviceIndex = lineSub.ServerDeviceIndex
                frm.DeviceName = lineSub.DeviceName
                frm.LineIndex = lineSub.DeviceLineIndex
                frm.LineName = lineSub.RemoteName
                frm.LocalName = lineSub.LocalName
                frm.Colour = lineSub.Colour
                frm.CaptureEnabled = uiInfo.CaptureEnabled
                frm.DisplayEnabled = uiInfo.DisplayInPlaybackEnabled
            Else
                lineSub = New ClientLineSubscription With {.Tag = New SQLDatabase.HardwareLineUiInfo}
            End If
            ' A cancel returns Nothing before anything is written, so an existing line is left
            ' untouched.
            If frm.ShowDialog(Me) <> DialogResult.OK Then Return Nothing
            ' A new line, or a line moved to another server, gets a new connection with a fresh
            ' GUID key. A line that stays on its server keeps its connection.
            If lineSub.Parent Is Nothing OrElse lineSub.Parent.Server.Reference <> frm.Server.Reference Then
                lineSub.Parent = New Connection(Guid.NewGuid.ToString) With {.Server = frm.Server}
            End If
            ' These writes change the passed object itself, so the row's tag already holds the
            ' edits; cmdEditHardwareLine_Click relies on this.
            lineSub.ServerDeviceIndex = frm.DeviceIndex
            lineSub.DeviceName = frm.DeviceName
            lineSub.DeviceLineIndex = frm.LineIndex
            lineSub.RemoteName = frm.LineName
            lineSub.LocalName = frm.LocalName
            lineSub.Colour = frm.Colour
            DirectCast(lineSub.Tag, SQLDatabase.HardwareLineUiInfo).CaptureEnabled = frm.CaptureEnabled
            DirectCast(lineSub.Tag, SQLDatabase.HardwareLineUiInfo).DisplayInPlaybackEnabled = frm.DisplayEnabled
            Return lineSub
        End Using
    End Function

    Private Sub cmdAddHardwareLine_Click(sender As Object, e As EventArgs) Handles cmdAddHardwareLine.Click
        Dim lineSub = PickHardwareLine(Nothing)
        If lineSub Is Nothing Then Return
        Dim itm = lvwHardware.Items.Add(ShowHardwareLine(New ListViewItem({"", "", "", "", "", "", "", ""}), lineSub))
        itm.Selected = True
        Me.EnableHardwareButtons()
        Me.BeenEdited = True
        ' Every line is checked again, not only the added one.
        CheckHardwareLines()
    End Sub

    Private Sub cmdEditHardwareLine_Click(sender As Object, e As EventArgs) Handles cmdEditHardwareLine.Click
        If lvwHardware.SelectedItems.Count = 0 Then Return
        Dim itm = lvwHardware.SelectedItems(0)
        ' PickHardwareLine edits the tag in place, so its result is used only to tell OK from
        ' cancel.
        If PickHardwareLine(DirectCast(itm.Tag, ClientLineSubscription)) Is Nothing Then Return
        ShowHardwareLine(itm, DirectCast(itm.Tag, ClientLineSubscription))
        Me.EnableHardwareButtons()
        Me.BeenEdited = True
        CheckHardwareLines()
    End Sub

    Private Sub lvwHardware_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles lvwHardware.MouseDoubleClick
        ' A double-click edits only when the Edit button is enabled, so it follows the button's
        ' rule.
        If cmdEditHardwareLine.Enabled Then cmdEditHardwareLine_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Asks each server whether it can give the listed lines, as a recorder subscribes them, waiting at most
    ''' five seconds for a server; the status column and icon show the answer, and only a line that answered can
    ''' be edited.
    ''' </summary>
    Private Sub CheckHardwareLines()
        ' The rows are copied into a list now, and the answers are written to these items later.
        Dim rows = lvwHardware.Items.Cast(Of ListViewItem).ToList
        If rows.Count = 0 Then Return
        lblQueryingServer.Visible = True
        For Each itm In rows
            itm.ImageIndex = -1
            itm.SubItems(HardwareColumnStatus).Text = "Checking..."
        Next
        Dim checks As New List(Of Task)
        ' One check runs per server, with the rows grouped by the server reference of their
        ' connection.
        For Each serverRows In rows.GroupBy(Function(r) DirectCast(r.Tag, ClientLineSubscription).Parent.Server.Reference)
            Dim items = serverRows.ToList
            Dim lines = items.Select(Function(r) DirectCast(r.Tag, ClientLineSubscription)).ToList
            ' A throwaway connection with a new key subscribes new objects holding only the device
            ' and line indexes. The check therefore leaves the rows' own subscriptions and
            ' connections untouched.
            Dim conn As New Connection(Guid.NewGuid.ToString) With {.Server = lines(0).Parent.Server, .AutoSubscribeToLines = True,
                .LineConnections = lines.Select(Function(l) New ClientLineSubscription With {.ServerDeviceIndex = l.ServerDeviceIndex, .DeviceLineIndex = l.DeviceLineIndex}).ToList}
            ' Connect runs on a pool thread, and Disconnect runs only after a successful connect.
            Dim check = Task.Run(Function()
                                     Dim result = conn.Connect()
                                     If result = HardwareReturnCodeEnum.OK Then conn.Disconnect()
                                     Return result
                                 End Function)
            ' After the check or 5000 ms, whichever ends first, the rows are updated on the
            ' window's thread. An answer that comes later is never shown.
            checks.Add(Task.WhenAny(check, Task.Delay(5000)).ContinueWith(Sub(t) ShowOnWindow(Sub() ShowLineStatus(items, conn, check))))
        Next
        ' The querying label is hidden only after every server's rows have been updated.
        Task.WhenAll(checks).ContinueWith(Sub(t) ShowOnWindow(Sub() lblQueryingServer.Visible = False))
    End Sub

    ''' <summary>
    ''' Runs the action on the window's thread, unless the window has closed meanwhile.
    ''' </summary>
    Private Sub ShowOnWindow(action As Action)
        Try
            ' Invoke waits while the window's thread runs the action, and it throws
            ' InvalidOperationException when the window's handle no longer exists.
            Invoke(action)
        Catch ex As InvalidOperationException
            ___BRDebug.Append("The Log settings window closed before the hardware answered.", DebugMode.Normal, DebugIndent.None)
        End Try
    End Sub

    Private Sub ShowLineStatus(items As List(Of ListViewItem), conn As Connection, check As Task(Of HardwareReturnCodeEnum))
        ' conn.LineConnections was built in the order of items, so index i pairs a row with its
        ' copy.
        For i = 0 To items.Count - 1
            Dim itm = items(i)
            ' The task is still running only when the 5-second wait ended first.
            If Not check.IsCompleted Then
                itm.ImageIndex = 2
                itm.SubItems(HardwareColumnStatus).Text = "Timed out"
            ElseIf check.Result <> HardwareReturnCodeEnum.OK Then
                itm.ImageIndex = 2
                itm.SubItems(HardwareColumnStatus).Text = "Unreachable"
            ElseIf conn.LineConnections(i).Line.UpdateSourceID = 0 Then
                itm.ImageIndex = 0
                itm.SubItems(HardwareColumnStatus).Text = "Unavailable"
            Else
                itm.ImageIndex = 1
                itm.SubItems(HardwareColumnStatus).Text = "OK"
            End If
        Next
        EnableHardwareButtons()
    End Sub

    Private Sub EnableDabControls()
        ' The three sets depend in tiers: the first on DAB alone, the pass-through set also on its
        ' own box, and the late e-mail set also on its box.
        For Each ctl As Control In {lblDABListenPort, txtDABPort, lblDABServiceName, txtDABServiceName, lblDABServicePassword, txtDABServicePassword, chkDABPassThru, chkSendDABLateEmail}
            ctl.Enabled = chkEnableDAB.Checked
        Next
        For Each ctl As Control In {lblDabPassIP, txtDABPassThroughIP, lblDABPassPort, txtDABPassThroughPort, lblDABPassServiceName, txtDABPassThroughServiceName,
                                    lblDABPassServicePass, txtDABPassThroughServicePassword}
            ctl.Enabled = chkEnableDAB.Checked AndAlso chkDABPassThru.Checked
        Next
        For Each ctl As Control In {lblDABEmailAfter, txtDABLateEmailFrequency, lblDABEmailMins}
            ctl.Enabled = chkEnableDAB.Checked AndAlso chkSendDABLateEmail.Checked
        Next
    End Sub

    Private Sub chkEnableDAB_CheckedChanged(sender As Object, e As EventArgs) Handles chkEnableDAB.CheckedChanged
        Me.EnableDabControls()
        ' Focus moves to the port only when DAB has just been turned on, since the box is usable
        ' only then.
        If (Me.chkEnableDAB.Checked) Then
            Me.txtDABPort.Focus()
        End If
        Me.BeenEdited = True
    End Sub

    Private Sub chkDABPassThru_CheckedChanged(sender As Object, e As EventArgs) Handles chkDABPassThru.CheckedChanged
        Me.EnableDabControls()
        ' Focus moves to the pass-through address only when pass-through has just been turned on.
        If (Me.chkDABPassThru.Checked) Then
            Me.txtDABPassThroughIP.Focus()
        End If
        Me.BeenEdited = True
    End Sub

#End Region

End Class
