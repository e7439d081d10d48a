Option Explicit On

Imports System
Imports System.IO
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports GaldeLio.MLCore5
Imports GaldeLio.Common5

Partial Public Class frmStream
	Inherits System.Windows.Forms.Form


	''' <summary>
	''' Removes the selected hardware line from lvwHardware. When mLogId is 0 the item is dropped at
	''' once, with no database query and no prompt. Otherwise the item's Tag must be a
	''' ClientLineSubscription, and the database is asked how many events that line already holds
	''' for this log. The user must then confirm once when there are no events, or twice when there
	''' are. Only the list changes here; BeenEdited marks the form as holding unsaved edits.
	''' </summary>
	Private Sub cmdRemoveHardwareLine_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
			Handles cmdRemoveHardwareLine.Click

        ' With no selection there is nothing to remove, and this check also keeps every
        ' SelectedItems(0) below from failing.
        If (Me.lvwHardware.SelectedItems Is Nothing) OrElse (Me.lvwHardware.SelectedItems.Count = 0) Then Exit Sub

        ' In this branch the item goes straight away, and the buttons and BeenEdited are left as
        ' they were.
        If (Me.mLogId = 0) Then
            Me.lvwHardware.Items.Remove(Me.lvwHardware.SelectedItems(0))
        Else

            ' TryCast yields Nothing when the Tag holds any other type, and in that case the
            ' handler returns without doing anything.
            Dim hSub As HardwareServiceCore5.ClientLineSubscription = TryCast(Me.lvwHardware.SelectedItems(0).Tag, HardwareServiceCore5.ClientLineSubscription)
            If (hSub Is Nothing) Then Exit Sub

            ' The count is keyed on this log's id and the subscription's Reference, and it decides
            ' which confirmation path runs below.
            Dim eventCount As Integer = SQLDatabase.HardwareLineHasEvents(My.Application.GetDatabaseConnectionString, Me.mLogId, hSub.Reference)
            Dim ans As MsgBoxResult
            ' With stored events the first prompt uses the critical style. Only a Yes there leads
            ' to a second, stronger prompt, and its answer overwrites ans. Every prompt defaults
            ' to No through DefaultButton2.
            If (eventCount > 0) Then
                ans = MsgBox(String.Format("Hardware Subscription '{0}' on server '{1}' has {2} events in the database.{3}{4}" + _
                   "If you delete the Line you will lose all of these events.{5}{6}Do you want to continue ?", _
                   hSub.LocalName, hSub.Parent.Server.Description, eventCount, Environment.NewLine, Environment.NewLine, Environment.NewLine, Environment.NewLine), _
                   MsgBoxStyle.Critical Or MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2, My.Application.Info.Title)
                If (ans = MsgBoxResult.Yes) Then
                    ans = MsgBox(String.Format("Are you REALLY sure you want to delete Hardware Subscription '{0}' on server '{1}', together " + _
                      "will all {2} previous events ?{3}{4}This cannot be undone.", _
                      hSub.LocalName, hSub.Parent.Server.Description, eventCount, Environment.NewLine, Environment.NewLine), _
                      MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2, My.Application.Info.Title)
                End If
            Else
                ans = MsgBox(String.Format("Do you want to remove the Hardware Subscription '{0}' on server '{1}' ?", hSub.LocalName, hSub.Parent.Server.Description), _
                  MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2, My.Application.Info.Title)
            End If
            ' A No from the single prompt, or from either of the two prompts, cancels the removal
            ' and hands focus back to the list.
            If (ans = MsgBoxResult.No) Then
                Me.lvwHardware.Focus()
                Exit Sub
            End If

            ' The index is captured before removal so that a neighbour can be selected afterwards.
            ' With 3 items, removing index 2 leaves 2 items; since 2 >= 2, item 1 is selected.
            ' Removing index 0 instead selects the new item 0, which was item 1 before.
            Dim selectedIndex As Integer = Me.lvwHardware.SelectedItems(0).Index
            Me.lvwHardware.Items.RemoveAt(selectedIndex)
            If selectedIndex >= Me.lvwHardware.Items.Count Then
                ' The removed item was the last one, so the new last item is selected, as long as
                ' any items remain.
                If Me.lvwHardware.Items.Count Then Me.lvwHardware.Items(selectedIndex - 1).Selected = True
            Else
                If (Me.lvwHardware.Items.Count > selectedIndex) Then
                    Me.lvwHardware.Items(selectedIndex).Selected = True
                End If
            End If
            ' EnableHardwareButtons, called just below, works these out again from the new
            ' selection and also sets the move up and move down buttons.
            Me.cmdRemoveHardwareLine.Enabled = (Me.lvwHardware.Items.Count > 0)
            Me.cmdEditHardwareLine.Enabled = (Me.lvwHardware.Items.Count > 0)

            Me.EnableHardwareButtons()

            Me.BeenEdited = True
        End If

    End Sub


    Private Sub chkCreateNetworkShare_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.BeenEdited = True
    End Sub


    ''' <summary>
    ''' One handler serves both combo boxes. SelectionChangeCommitted is raised only when the user
    ''' picks an item, so values set by code while the form is filled in do not mark it as edited.
    ''' </summary>
    Private Sub cboRecordChannels_SelectionChangeCommitted(ByVal sender As System.Object, ByVal e As System.EventArgs) _
      Handles cboRecordChannels.SelectionChangeCommitted, cboSourceDevice.SelectionChangeCommitted
        Me.BeenEdited = True
    End Sub


    Private Sub chkOnlyLogMetadataOnChange_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) _
    Handles chkOnlyLogMetadataOnChange.CheckedChanged
        Me.BeenEdited = True
    End Sub


    Private Sub txtMetadataFormat_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles txtMetadataFormat.TextChanged
        Me.BeenEdited = True
    End Sub

    ''' <summary>
    ''' Despite its name, this handler is wired to txtSilenceStartTrigger.
    ''' </summary>
    Private Sub txtSilenceDetectionTime_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtSilenceStartTrigger.TextChanged
        Me.BeenEdited = True
    End Sub

    ''' <summary>
    ''' Handling both Scroll and ValueChanged keeps the label in step whether the value is dragged
    ''' or set in code; a value of 35 shows "35%". Because of ValueChanged, a value set in code also
    ''' sets BeenEdited.
    ''' </summary>
    Private Sub tbSilenceVolumeThreshold_Scroll(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbSilenceVolumeThreshold.Scroll, tbSilenceVolumeThreshold.ValueChanged
        Me.lblSilenceVolume.Text = Me.tbSilenceVolumeThreshold.Value & "%"
        Me.BeenEdited = True
    End Sub

    Private Sub txtPulseSilenceAlarm_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtPulseSilenceAlarm.TextChanged
        Me.BeenEdited = True
    End Sub

    Private Sub txtSilenceAlarmEmail_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtSilenceAlarmEmail.TextChanged
        Me.BeenEdited = True
    End Sub

    Private Sub txtSilenceEmailFrequencyMins_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.BeenEdited = True
    End Sub

    Private Sub txtDABPort_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtDABPort.TextChanged
        Me.BeenEdited = True
    End Sub

    Private Sub txtDABServiceName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtDABServiceName.TextChanged
        Me.BeenEdited = True
    End Sub

    Private Sub txtDABServicePassword_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtDABServicePassword.TextChanged
        Me.BeenEdited = True
    End Sub

    Private Sub txtDABPassThroughIP_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtDABPassThroughIP.TextChanged
        Me.BeenEdited = True
    End Sub

    Private Sub txtDABPassThroughPort_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtDABPassThroughPort.TextChanged
        Me.BeenEdited = True
    End Sub

    Private Sub txtDABPassThroughServiceName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtDABPassThroughServiceName.TextChanged
        Me.BeenEdited = True
    End Sub

    Private Sub txtDABPassThroughServicePassword_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtDABPassThroughServicePassword.TextChanged
        Me.BeenEdited = True
    End Sub

    ''' <summary>
    ''' EnableEpgControls runs first so that txtEPGPort is already enabled when Focus is called; a
    ''' disabled control cannot take focus.
    ''' </summary>
    Private Sub chkImportEPG_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkImportEPG.CheckedChanged
        Me.EnableEpgControls()
        If (Me.chkImportEPG.Checked) Then
            Me.txtEPGPort.Focus()
        End If
        Me.BeenEdited = True
    End Sub

    ''' <summary>
    ''' The Twitter account label and box are usable only while importing from Twitter is ticked.
    ''' </summary>
    Private Sub chkImportTwitter_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkImportTwitter.CheckedChanged
        Me.lblTwitterAccounts.Enabled = Me.chkImportTwitter.Checked
        Me.txtTwitterAccounts.Enabled = Me.chkImportTwitter.Checked
        Me.BeenEdited = True
    End Sub

    ''' <summary>
    ''' Shown is raised after the form is first displayed, so the name box gets focus once the form
    ''' is visible.
    ''' </summary>
    Private Sub frmStream_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        Me.txtName.Focus()
    End Sub


    ''' <summary>
    ''' The delete-after controls follow the checkbox. The size and time summary is recalculated
    ''' only while mbLoading is False.
    ''' </summary>
    Private Sub chkDeleteAudio_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkDeleteAudio.CheckedChanged
        Dim controlsOn As Boolean = Me.chkDeleteAudio.Checked
        Me.lblDelete.Enabled = controlsOn
        Me.txtDeleteDays.Enabled = controlsOn
        Me.lblDeleteDays.Enabled = controlsOn
        Me.txtDeleteHours.Enabled = controlsOn
        Me.lblDeleteHours.Enabled = controlsOn
        If (Me.mbLoading = False) Then Me.ShowSizeAndTimeSummary()
        Me.BeenEdited = True
    End Sub


    ''' <summary>
    ''' Unticking standard format also clears archive format and its retention fields, so that
    ''' archiving is off whenever standard format is off.
    ''' </summary>
    Private Sub chkStandardFormat_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkStandardFormat.CheckedChanged
        Dim controlsOn As Boolean = Me.chkStandardFormat.Checked
        Me.lblStandardFormat.Enabled = controlsOn
        Me.cmdEditStandard.Enabled = controlsOn
        Me.lblConvertStandard.Enabled = controlsOn
        Me.txtStandardDays.Enabled = controlsOn
        Me.lblStandardDays.Enabled = controlsOn
        Me.txtStandardHours.Enabled = controlsOn
        Me.lblStandardHours.Enabled = controlsOn
        Me.chkArchiveFormat.Enabled = controlsOn
        If (controlsOn = False) Then
            Me.chkArchiveFormat.Checked = False
            ' Called directly so that the archive controls are updated even when the box was
            ' already unchecked; setting Checked to its current value raises no change event.
            Me.chkArchiveFormat_CheckedChanged(Me, System.EventArgs.Empty)
            ' Setting these texts raises TextChanged on both boxes, which runs
            ' ShowSizeAndTimeSummary and sets BeenEdited even while loading.
            Me.txtArchiveDays.Text = "0"
            Me.txtArchiveHours.Text = "0"
        End If
        If (Me.mbLoading = False) Then Me.ShowSizeAndTimeSummary()
        Me.BeenEdited = True
    End Sub

    ''' <summary>
    ''' One handler serves all four retention boxes. Unlike the checkbox handlers above, it
    ''' recalculates the summary without checking mbLoading.
    ''' </summary>
    Private Sub txtStandardHours_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtStandardHours.TextChanged, txtStandardDays.TextChanged, txtArchiveDays.TextChanged, txtArchiveHours.TextChanged
        Me.ShowSizeAndTimeSummary()
        Me.BeenEdited = True
    End Sub

    Private Sub txtDeleteDays_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtDeleteDays.TextChanged
        Me.ShowSizeAndTimeSummary()
        Me.BeenEdited = True
    End Sub

    Private Sub txtDeleteHours_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtDeleteHours.TextChanged
        Me.ShowSizeAndTimeSummary()
        Me.BeenEdited = True
    End Sub

    Private Sub txtDescription_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtDescription.TextChanged
        Me.BeenEdited = True
    End Sub


    ''' <summary>
    ''' A whitespace-only name still enables the button; cmdCreateShare_Click then rejects that
    ''' name.
    ''' </summary>
    Private Sub txtNetworkShare_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtNetworkShare.TextChanged
        Me.cmdCreateShare.Enabled = (Me.txtNetworkShare.Text.Length <> 0)
        Me.BeenEdited = True
    End Sub

    Private Sub chkAutostart_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkAutostart.CheckedChanged
        Me.BeenEdited = True
    End Sub

    Private Sub cboSilentChannels_SelectionChangeCommitted(ByVal sender As System.Object, ByVal e As System.EventArgs) _
      Handles cboSilentChannels.SelectionChangeCommitted
        Me.BeenEdited = True
    End Sub

    Private Sub txtTwitterAccounts_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtTwitterAccounts.TextChanged
        Me.BeenEdited = True
    End Sub


    ''' <summary>
    ''' Shares the archive folder under the name in txtNetworkShare. It first requires both a share
    ''' name and a folder. A missing folder may be created, and that Yes also counts as consent to
    ''' share; an existing folder needs its own confirmation. CreateNetReadOnlyEveryoneShare then
    ''' returns a code: 0 means the share was created, 2 means the folder was already shared, and
    ''' any other value is shown as an error.
    ''' </summary>
    Private Sub cmdCreateShare_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
      Handles cmdCreateShare.Click

        If (String.IsNullOrWhiteSpace(Me.txtNetworkShare.Text)) Then
            MsgBox("You must enter a Share Name before you can create the share.", MsgBoxStyle.Exclamation, _
              My.Application.Info.Title)
            Exit Sub
        End If
        If (String.IsNullOrWhiteSpace(Me.txtArchiveFolder.Text)) Then
            MsgBox("You must enter a Destination directory before you can share it.", MsgBoxStyle.Exclamation, _
              My.Application.Info.Title)
            Exit Sub
        End If

        ' If creating the directory fails, the error is reported through BRDebug and no share is
        ' attempted.
        If My.Computer.FileSystem.DirectoryExists(Me.txtArchiveFolder.Text) = False Then
            Select Case (MsgBox("The directory '" + Me.txtArchiveFolder.Text + "' cannot be shared as it does not exist." + _
             StrDup(2, Environment.NewLine) + _
             "Do you want Myriad Logging to create it and then share it ?", _
              MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2, _
              My.Application.Info.Title))
                Case MsgBoxResult.No
                    Exit Sub
                Case MsgBoxResult.Yes
                    Try
                        My.Computer.FileSystem.CreateDirectory(Me.txtArchiveFolder.Text)
                    Catch ex As Exception
                        BRDebug.ReportError("creating the directory", ex, False)
                        Exit Sub
                    End Try
            End Select
        Else
            If MsgBox(String.Format("Do you want to share the directory '{0}' as '{1}' ?", Me.txtArchiveFolder.Text, Me.txtNetworkShare.Text), _
             MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2, My.Application.Info.Title) = MsgBoxResult.No Then
                Exit Sub
            End If
        End If
        Dim resultCode As Integer
        Try
            ' Any exception from the sharing call is reported the same way, and the result
            ' handling below is skipped.
            resultCode = CreateNetReadOnlyEveryoneShare(Me.txtArchiveFolder.Text, Me.txtNetworkShare.Text, "Myriad Logging v5 Audio")
        Catch ex As Exception
            BRDebug.ReportError("sharing the directory '" + Me.txtArchiveFolder.Text + "'", ex, False)
            Exit Sub
        End Try

        If (resultCode = 2) Then
            MsgBox("The directory '" + Me.txtArchiveFolder.Text + "' is already shared.", _
              MsgBoxStyle.Information, My.Application.Info.Title)
        ElseIf (resultCode) Then
            MsgBox(String.Format("Error code {0}:{1}The directory '{2}' could not be shared.{3}This Log will not be available in {4} " + _
              "Playback until this directory is shared with the name '{5}'.", _
              resultCode, Environment.NewLine, Me.txtArchiveFolder.Text, Environment.NewLine, _
              "Myriad Logging", Me.txtNetworkShare.Text), MsgBoxStyle.Exclamation, My.Application.Info.Title)
        Else
            MsgBox("Share created.", _
              MsgBoxStyle.Information, My.Application.Info.Title)
        End If

    End Sub


    ''' <summary>
    ''' Runs only for an existing log. It counts the non-deleted logs of the other stream type, the
    ''' type this log could be switched to. If that count has reached the licensed allowance, both
    ''' source-type options are disabled and the warning label is shown. For example, with a
    ''' hardware-input log, AllowedNetLogs of 2 and 2 internet logs, 2 &gt;= 2 blocks the switch.
    ''' </summary>
    Private Sub CheckLicenseForLogTypeChange()
        BRDebug.EnterMethod(DebugMode.Normal)
        If (Me.mbIsNew = False) Then
            Try
                Dim sql As String
                Dim maxNum As Integer
                Dim typeName As String
                ' The query counts the type this log would become, not its current type.
                If (Me.mStream.BaseStream.StreamType = LoggingAudioFormat.StreamType.eHardwareInput) Then
                    sql = "USE MyriadLogging;SELECT COUNT([ID]) FROM [Log] WHERE [RequestedState] <> " & LogState.Deleted & " AND [StreamType]=" & LoggingAudioFormat.StreamType.eInternetStream
                    maxNum = My.Application.ProductFeatures.AllowedNetLogs
                    typeName = "Internet"
                Else
                    sql = "USE MyriadLogging;SELECT COUNT([ID]) FROM [Log] WHERE [RequestedState] <> " & LogState.Deleted & " AND [StreamType]=" & LoggingAudioFormat.StreamType.eHardwareInput
                    maxNum = My.Application.ProductFeatures.AllowedDeviceLogs
                    typeName = "Soundcard"
                End If
                Using sqlConn As New SqlClient.SqlConnection(My.Application.GetDatabaseConnectionString)
                    sqlConn.Open()
                    Using sqlCmd As New SqlClient.SqlCommand(sql, sqlConn)
                        ' ExecuteScalar returns an Object, which is compared with the Integer
                        ' allowance through conversion at run time.
                        If sqlCmd.ExecuteScalar() >= maxNum Then
                            Me.optNetStream.Enabled = False
                            Me.optSoundcard.Enabled = False
                            ' The placeholder LOGTYPE is replaced in the label text itself, so
                            ' after the first call the text keeps that first type name.
                            Me.lblCannotChangeSourceType.Text = Me.lblCannotChangeSourceType.Text.Replace("LOGTYPE", typeName)
                            Me.lblCannotChangeSourceType.Visible = True
                        End If
                    End Using
                End Using
            Catch ex As Exception
                ' A failed connection or query is only logged, and the source-type options keep
                ' their current state.
                BRDebug.Append(ex.Message, DebugMode.Normal, DebugIndent.None)
            End Try
        End If
        BRDebug.ExitMethod(DebugMode.Normal)
    End Sub

    ''' <summary>
    ''' The default catalogue lives in a MyriadLoggingCatalogue folder at the root of the archive
    ''' folder's drive. For an archive at D:\Logs\Audio the file is
    ''' D:\MyriadLoggingCatalogue\MyriadLogging5DefaultCatalogue.cat. A missing folder is created
    ''' and shared. A missing file gets this log as section "01"; an existing file has every entry
    ''' named existingName renamed to the stream's current name.
    ''' </summary>
    Private Sub UpdateDefaultCatalogueFile(ByVal existingName As String)
        Dim defaultCatDir As String = Path.Combine(Path.GetPathRoot(Me.txtArchiveFolder.Text), "MyriadLoggingCatalogue\")
        If My.Computer.FileSystem.DirectoryExists(defaultCatDir) = False Then
            Try
                Directory.CreateDirectory(defaultCatDir)
            Catch ex As Exception
                BRDebug.ReportError("creating the default Myriad Logging Catalogue Folder at " + defaultCatDir, ex, False)
                Return
            End Try

            Dim retCode As Integer = CreateNetReadOnlyEveryoneShare(defaultCatDir, "MyriadLoggingCatalogue", "Myriad Logging 5 Catalogue")
            ' Code 2 is accepted alongside 0, matching the already-shared case in
            ' cmdCreateShare_Click; any other code is reported and stops the update.
            If retCode <> 0 And retCode <> 2 Then
                BRDebug.ReportError("sharing the default Myriad Logging Catalogue Folder at " + defaultCatDir, "Error code: " + retCode.ToString, False)
                Return
            End If
        End If
        defaultCatDir = Path.Combine(defaultCatDir, "MyriadLogging5DefaultCatalogue.cat")
        ' The connection string stored in the catalogue keeps the application's server and
        ' database, but switches from integrated security to a SQL login.
        Dim csb As New SqlConnectionStringBuilder(My.Application.GetDatabaseConnectionString)
        csb.IntegratedSecurity = False
        csb.UserID = "MyriadLoggingUser"
        csb.Password = "YOUR_DB_PASSWORD"

        ' The first entry goes in section "01", the two-digit naming that
        ' AddToDefaultCatalogueFile scans for.
        If BRGeneral.CheckFileExists(defaultCatDir) = False Then
            Dim ini As New cINIFile(defaultCatDir)
            ini.WriteString("01", "ID", Me.mStream.BaseStream.ID)
            ini.WriteString("01", "Name", Me.mStream.BaseStream.Name)
            ini.WriteString("01", "Connection", csb.ConnectionString)
        Else
            Try
                Dim cat As New Catalogue
                ' Names are compared ignoring case, and the file is written back only when Read
                ' succeeds.
                If (cat.Read(defaultCatDir)) Then
                    For Each catItem In cat.Items
                        If String.Compare(catItem.Name, existingName, True) = 0 Then
                            catItem.Name = Me.mStream.BaseStream.Name
                        End If
                    Next
                    cat.Write("")
                End If
            Catch ex As Exception
                ' A temporary TopMost owner form puts the message above other windows; Using
                ' disposes of it afterwards.
                Dim frmTop As New Form
                frmTop.TopMost = True
                Using frmTop
                    MessageBox.Show(frmTop, String.Format("There was a problem writing the new Log to the default {0} Catalogue File at {1}:{2}{3}{4}", _
                                    "Myriad Logging", defaultCatDir, Environment.NewLine, Environment.NewLine, ex.Message), _
                                    My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Information)
                End Using
            End Try
       End If
    End Sub


    ''' <summary>
    ''' Registers this log in the default catalogue file. It follows the same steps as
    ''' UpdateDefaultCatalogueFile to create the folder, share it and build the connection string.
    ''' Then, rather than renaming, it writes the log into the first free numbered section.
    ''' </summary>
    Private Sub AddToDefaultCatalogueFile()
        Dim defaultCatDir As String = Path.Combine(Path.GetPathRoot(Me.txtArchiveFolder.Text), "MyriadLoggingCatalogue\")
        Dim ini As cINIFile
        If My.Computer.FileSystem.DirectoryExists(defaultCatDir) = False Then
            Try
                Directory.CreateDirectory(defaultCatDir)
            Catch ex As Exception
                BRDebug.ReportError("creating the default Myriad Logging Catalogue Folder at " + defaultCatDir, ex, False)
                Return
            End Try

            Dim retCode As Integer = CreateNetReadOnlyEveryoneShare(defaultCatDir, "MyriadLoggingCatalogue", "Myriad Logging 5 Catalogue")
            If retCode <> 0 And retCode <> 2 Then
                BRDebug.ReportError("sharing the default Myriad Logging Catalogue Folder at " + defaultCatDir, "Error code: " + retCode.ToString, False)
                Return
            End If
        End If
        defaultCatDir = Path.Combine(defaultCatDir, "MyriadLogging5DefaultCatalogue.cat")
        Dim csb As New SqlConnectionStringBuilder(My.Application.GetDatabaseConnectionString)
        csb.IntegratedSecurity = False
        csb.UserID = "MyriadLoggingUser"
        csb.Password = "YOUR_DB_PASSWORD"

        If BRGeneral.CheckFileExists(defaultCatDir) = False Then
            ini = New cINIFile(defaultCatDir)
            ini.WriteString("01", "ID", Me.mStream.BaseStream.ID)
            ini.WriteString("01", "Name", Me.mStream.BaseStream.Name)
            ini.WriteString("01", "Connection", csb.ConnectionString)
        Else
            ini = New cINIFile(defaultCatDir)
            Dim bSaved As Boolean
            ' Sections are tried from "01" upwards; D2 pads only to two digits, so 100 and above
            ' read "100" and so on, up to "1000". A section is free when its ID is missing,
            ' because the default is "0", or when it reads as 0. Val also gives 0 for text that is
            ' not numeric. For example, with IDs in 01 and 02 and no 03, the log is written to
            ' "03".
            For i = 1 To 1000
                If Val(ini.ReadString(i.ToString("D2"), "ID", "0")) = 0 Then
                    ini.WriteString(i.ToString("D2"), "ID", Me.mStream.BaseStream.ID)
                    ini.WriteString(i.ToString("D2"), "Name", Me.mStream.BaseStream.Name)
                    ini.WriteString(i.ToString("D2"), "Connection", csb.ConnectionString)
                    bSaved = True
                    Exit For
                End If
            Next
            ' When all 1000 sections are taken, nothing is written and the user is told; the log
            ' itself is unaffected.
            If bSaved = False Then
                Dim frmTop As New Form
                frmTop.TopMost = True
                Using frmTop
                    MessageBox.Show(frmTop, "There was a problem writing the new Log to the default Myriad Logging Catalogue File at " + defaultCatDir + _
                                    " as the maximum number of Logs in a Catalogue file is " + CStr(1000) + ".  The Log will still run, but to be available in Myriad Logging Playback " + _
                                    "it will need to be manually added to a Catalogue file, or Playback will need to connect to a Myriad Logging database directly.", _
                                    My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Information)
                End Using
            End If
        End If
    End Sub


    ''' <summary>
    ''' EnableDabControls runs before the focus call so that the frequency box is enabled when it
    ''' takes focus.
    ''' </summary>
    Private Sub chkSendDABLateEmail_CheckStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) _
            Handles chkSendDABLateEmail.CheckStateChanged
        Me.EnableDabControls()
        Me.BeenEdited = True
        If (Me.chkSendDABLateEmail.Checked) Then
            Me.txtDABLateEmailFrequency.Focus()
        End If
    End Sub

    Private Sub txtDABLateEmailFrequency_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) _
      Handles txtDABLateEmailFrequency.GotFocus
        ' SelectAll is posted with BeginInvoke so that it runs after focus handling has finished;
        ' a direct call could be undone by the click that placed the caret.
        Me.BeginInvoke(New Action(Sub()
                                      Me.txtDABLateEmailFrequency.SelectAll()
                                  End Sub))
    End Sub

    Private Sub txtDABLateEmailFrequency_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) _
            Handles txtDABLateEmailFrequency.TextChanged
        Me.BeenEdited = True
    End Sub

    Private Sub txtNowPlayingPort_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) _
      Handles txtNowPlayingPort.GotFocus
        ' Same deferred SelectAll as the DAB frequency box, for the same reason.
        Me.BeginInvoke(New Action(Sub()
                                      Me.txtNowPlayingPort.SelectAll()
                                  End Sub))
    End Sub

    Private Sub txtNowPlayingPort_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) _
            Handles txtNowPlayingPort.TextChanged
        Me.BeenEdited = True
    End Sub

    Private Sub tabSubMetadata_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) _
            Handles tabSubMetadata.SelectedIndexChanged
        ' The pro-only frame is checked again each time the metadata sub-tab changes.
        Me.ShowProOnlyFrame()
    End Sub

    Private Sub txtSilenceEndTrigger_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) _
            Handles txtSilenceEndTrigger.TextChanged
        Me.BeenEdited = True
    End Sub


    Private Sub chkLateEPGEmail_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) _
            Handles chkLateEPGEmail.CheckedChanged
        Me.EnableEpgControls()
        If (Me.chkLateEPGEmail.Checked) Then
            Me.txtLateEPGEmailMins.Focus()
        End If
        Me.BeenEdited = True
    End Sub


    ''' <summary>
    ''' The late-EPG email controls need both checkboxes ticked. With import on and late email off,
    ''' the port is usable but the minutes box is disabled.
    ''' </summary>
    Private Sub EnableEpgControls()
        Me.lblEPGPort.Enabled = Me.chkImportEPG.Checked
        Me.txtEPGPort.Enabled = Me.chkImportEPG.Checked
        Me.chkLateEPGEmail.Enabled = Me.chkImportEPG.Checked
        Me.lblLateEPGAfter.Enabled = (Me.chkImportEPG.Checked AndAlso Me.chkLateEPGEmail.Checked)
        Me.txtLateEPGEmailMins.Enabled = (Me.chkImportEPG.Checked AndAlso Me.chkLateEPGEmail.Checked)
        Me.lblLateEPGMins.Enabled = (Me.chkImportEPG.Checked AndAlso Me.chkLateEPGEmail.Checked)
    End Sub


    ''' <summary>
    ''' GetStreamFormat edits the preview format, and the result is applied only when it returns
    ''' True. BeenEdited is set only when the new format differs by Equals, so confirming an
    ''' unchanged format leaves the form unedited.
    ''' </summary>
    Private Sub cmdEditPreviewFormat_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
            Handles cmdEditPreviewFormat.Click

        Dim oldFormat As LoggingAudioFormat = Me.mPreviewFormat
        Dim newFormat As LoggingAudioFormat = Nothing
        Me.Cursor = Cursors.WaitCursor
        If Me.GetStreamFormat(Me.mPreviewFormat, newFormat, "Preview Format") Then
            Me.mPreviewFormat = newFormat
            Me.lblPreviewFormat.Text = Me.mPreviewFormat.ToNiceString

            Me.ShowSizeAndTimeSummary()

            If (oldFormat.Equals(Me.mPreviewFormat) = False) Then
                Me.BeenEdited = True
            End If
        End If
        Me.Cursor = Cursors.Default

    End Sub


    Private Sub chkCreatePreviews_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) _
            Handles chkCreatePreviews.CheckedChanged
        ' The preview format label and edit button follow the checkbox, and the summary is
        ' recalculated because previews affect the size and time figures.
        If (Me.chkCreatePreviews.Checked) Then
            Me.lblPreviewFormat.Enabled = True
            Me.cmdEditPreviewFormat.Enabled = True
        Else
            Me.lblPreviewFormat.Enabled = False
            Me.cmdEditPreviewFormat.Enabled = False
        End If
        Me.ShowSizeAndTimeSummary()
        Me.BeenEdited = True
    End Sub

    Private Sub txtEPGPort_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtEPGPort.TextChanged
        Me.BeenEdited = True
    End Sub

    Private Sub txtLateEPGEmailMins_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) _
            Handles txtLateEPGEmailMins.TextChanged
        Me.BeenEdited = True
    End Sub

    ''' <summary>
    ''' Keeps the four hardware-line buttons in step with the list. With no items or no selection,
    ''' all four are off. Otherwise Edit needs ImageIndex 1 on the selected item, Up needs it not to
    ''' be first, and Down needs it not to be last. With 3 items and index 2 selected, Up is on and
    ''' Down is off.
    ''' </summary>
    Private Sub EnableHardwareButtons()

        If Me.lvwHardware.Items.Count = 0 Then
            Me.cmdEditHardwareLine.Enabled = False
            Me.cmdRemoveHardwareLine.Enabled = False
            Me.cmdHwLineMoveUp.Enabled = False
            Me.cmdHwLineMoveDown.Enabled = False
        Else
            If (Me.lvwHardware.SelectedItems Is Nothing) OrElse (Me.lvwHardware.SelectedItems.Count = 0) Then
                Me.cmdEditHardwareLine.Enabled = False
                Me.cmdRemoveHardwareLine.Enabled = False
                Me.cmdHwLineMoveUp.Enabled = False
                Me.cmdHwLineMoveDown.Enabled = False
            Else
                Me.cmdEditHardwareLine.Enabled = (Me.lvwHardware.SelectedItems(0).ImageIndex = 1)
                Me.cmdRemoveHardwareLine.Enabled = True
                Me.cmdHwLineMoveUp.Enabled = (Me.lvwHardware.SelectedItems(0).Index > 0)
                Me.cmdHwLineMoveDown.Enabled = (Me.lvwHardware.SelectedItems(0).Index < (Me.lvwHardware.Items.Count - 1))
            End If

        End If
    End Sub


    ''' <summary>
    ''' Moves the selected item up by removing it and inserting the same ListViewItem at index - 1.
    ''' SelectedItems(0) is read without a check; this relies on EnableHardwareButtons keeping the
    ''' button disabled when nothing is selected.
    ''' </summary>
    Private Sub cmdHwLineMoveUp_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
            Handles cmdHwLineMoveUp.Click
        If (Me.lvwHardware.SelectedItems(0).Index > 0) Then
            Dim itm As ListViewItem = Me.lvwHardware.SelectedItems(0)
            Dim ind As Integer = itm.Index
            Me.lvwHardware.Items.RemoveAt(itm.Index)
            Me.lvwHardware.Items.Insert(ind - 1, itm)
            Me.EnableHardwareButtons()
            Me.BeenEdited = True
        End If
    End Sub


    Private Sub cmdHwLineMoveDown_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles cmdHwLineMoveDown.Click
        ' The mirror of move up: the same item is reinserted at index + 1, but only when it is not
        ' already last.
        If (Me.lvwHardware.SelectedItems(0).Index < (Me.lvwHardware.Items.Count - 1)) Then
            Dim itm As ListViewItem = Me.lvwHardware.SelectedItems(0)
            Dim ind As Integer = itm.Index
            Me.lvwHardware.Items.RemoveAt(itm.Index)
            Me.lvwHardware.Items.Insert(ind + 1, itm)
            Me.EnableHardwareButtons()
            Me.BeenEdited = True
        End If
    End Sub

    Private Sub lvwHardware_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) _
            Handles lvwHardware.SelectedIndexChanged
        ' Every selection change, including the change to no selection, sets the button states
        ' again.
        Me.EnableHardwareButtons()
    End Sub

    Private Sub chkListenNowPlaying_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles chkListenNowPlaying.CheckedChanged
        Me.lblNowPlayingPort.Enabled = Me.chkListenNowPlaying.Checked
        Me.txtNowPlayingPort.Enabled = Me.chkListenNowPlaying.Checked
        If Me.chkListenNowPlaying.Checked Then
            ' Any failure to take focus is ignored; the port box has already been enabled above.
            Try
                Me.txtNowPlayingPort.Focus()
            Catch ex As Exception

            End Try
        End If
        Me.BeenEdited = True
    End Sub

End Class
