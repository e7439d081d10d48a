Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Windows.Forms
Imports GaldeLio.MLCore5
Imports Xunit

''' <summary>
''' The user interface's Options window (010 frmOptions) and its dialogs under Xvfb, against the SQL Server stand-in
''' that .ci/run starts; the tests start the SMTP stand-in and the hardware service themselves. They share the
''' service tests' collection, as both write the application settings.
''' </summary>
<Collection("Test collection for GaldeLio.Tests.ServiceTests")>
Public Class OptionsTests


    ''' <summary>
    ''' Runs once, before the first test of the class touches any shared member, so every window
    ''' these tests open sees the Pro features; the launch window is only constructed for that and
    ''' is disposed at once.
    ''' </summary>
    Shared Sub New()
        ' The licence features as the launch window hands them to the application.
        Call New frmLaunchChecks(New LicenseFeatures With {.ProductType = ProductTypeEnum.Pro}).Dispose()
    End Sub

    ''' <summary>
    ''' Polls for up to 30 seconds and pumps the message loop between checks, so WinForms timers
    ''' (including those of WhenShown) and control updates keep running on this thread while it
    ''' waits. It returns a final evaluation of the condition, so a condition that turns true just
    ''' at the deadline still counts.
    ''' </summary>
    Private Shared Function WaitFor(condition As Func(Of Boolean)) As Boolean
        Dim until = Date.Now.AddSeconds(30)
        Do Until condition() OrElse Date.Now > until
            ' Without DoEvents no timer tick or asynchronous control update could happen during
            ' the wait, and the condition could never change.
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Return condition()
    End Function

    ''' <summary>
    ''' Runs the action on each new visible window of that type that this thread shows, until disposed.
    ''' </summary>
    Private Shared Function WhenShown(typeName As String, action As Action(Of Form)) As Timer
        ' Each handled form stays in this set, so a window that is still open on later ticks gets
        ' the action only once.
        Dim seen As New HashSet(Of Form)
        ' A Windows Forms timer ticks on the thread that created it and only while a message loop
        ' runs there. A modal dialog's own loop or WaitFor's DoEvents is enough, which is how the
        ' action can drive a dialog that blocks the caller inside ShowDialog.
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   ' Only forms already visible and owned by this thread qualify,
                                   ' matched by the type's name as a string so that non-public
                                   ' window types can be matched too. At most one new form is
                                   ' taken per tick, so two new windows need two ticks (about 100
                                   ' ms).
                                   Dim form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Visible AndAlso Not f.InvokeRequired AndAlso f.GetType.Name = typeName AndAlso Not seen.Contains(f))
                                   If form Is Nothing Then Exit Sub
                                   seen.Add(form)
                                   ' If the action closes a modal dialog, its ShowDialog call
                                   ' returns after this tick finishes.
                                   action(form)
                               End Sub
        timer.Start()
        ' The caller must dispose the timer to stop the polling; the tests do so through Using or
        ' an explicit Dispose.
        Return timer
    End Function

    ''' <summary>
    ''' Answers OK to the message boxes, keeping their texts.
    ''' </summary>
    Private Shared Function AnswerMessages(texts As List(Of String)) As Timer
        Return WhenShown("MessageBoxForm", Sub(box)
                                               ' Reads the message box form's non-public
                                               ' msgbox_text field by reflection; if no such field
                                               ' exists, GetField returns Nothing and this line
                                               ' throws.
                                               texts.Add(CStr(box.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
                                               ' Setting DialogResult on a modal form closes it, so
                                               ' the code that showed the box carries on as if OK
                                               ' were pressed.
                                               box.DialogResult = DialogResult.OK
                                           End Sub)
    End Function

    ''' <summary>
    ''' The Options window as the main window's menu opens it.
    ''' </summary>
    Private Shared Function OpenOptions() As frmOptions
        ' The stored settings are loaded before the window is shown, so its controls start from
        ' the saved values.
        Dim frm As New frmOptions
        frm.ReadSettings()
        ' Show is modeless, so the test continues at once and must close or dispose the window
        ' itself, through OK or a Using block.
        frm.Show()
        Return frm
    End Function

    ''' <summary>
    ''' Clicks the button as the user does, once its tab pages are in front.
    ''' </summary>
    Private Shared Sub Click(button As Button)
        ' Walks from the button up to the form, bringing every enclosing tab page to the front of
        ' its TabControl, so nested tabs end up all selected.
        Dim c As Control = button
        Do Until c Is Nothing
            If TypeOf c Is TabPage Then CType(c.Parent, TabControl).SelectedTab = CType(c, TabPage)
            c = c.Parent
        Loop
        ' PerformClick raises Click only when the button can be selected, and a button on a tab
        ' page that is not in front cannot be; hence the walk above.
        button.PerformClick()
    End Sub

    Private Shared Function AllControls(parent As Control) As IEnumerable(Of Control)
        ' Depth first: each control comes just before all of its descendants. The sequence is lazy
        ' and is rebuilt every time it is enumerated.
        Return parent.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

    ''' <summary>
    ''' What the window's setting controls show.
    ''' </summary>
    Private Shared Function Settings(frm As frmOptions) As List(Of String)
        ' Only named controls of these kinds count. Check boxes read as True or False, date
        ' pickers as the time of day alone (their date part is ignored), and the rest by Text. A
        ' picker set to 01:07 reads as its name followed by "=01:07:00". The order follows the
        ' control tree, so two windows of this type list their controls in the same order, which
        ' the Assert.Equal on the lists needs.
        Return AllControls(frm).Where(Function(c) c.Name <> "" AndAlso (TypeOf c Is TextBoxBase OrElse TypeOf c Is ComboBox OrElse TypeOf c Is NumericUpDown OrElse TypeOf c Is CheckBox OrElse TypeOf c Is DateTimePicker)) _
            .Select(Function(c) c.Name & "=" & If(TypeOf c Is CheckBox, CStr(CType(c, CheckBox).Checked), If(TypeOf c Is DateTimePicker, CType(c, DateTimePicker).Value.TimeOfDay.ToString, c.Text))).ToList
    End Function

    Private Shared Sub ToggleCheckBoxes(frm As frmOptions)
        For Each box In AllControls(frm).OfType(Of CheckBox)
            ' Flipping every box twice restores them, which the first test relies on to put its
            ' changes back.
            box.Checked = Not box.Checked
        Next
    End Sub

    <Fact>
    Public Sub SettingsSavedWithOKAreReadBackByANewOptionsWindow()
        Dim messages As New List(Of String)
        ' Any message box shown during the test is answered and its text kept; the test expects
        ' none.
        Dim answers = AnswerMessages(messages)
        Dim frm = OpenOptions()
        Dim minutes = 60
        ToggleCheckBoxes(frm)
        For Each picker In AllControls(frm).OfType(Of DateTimePicker)
            ' Gives each picker its own time, 7 minutes apart from 01:07 on. With three pickers
            ' they get 01:07, 01:14 and 01:21, and minutes ends at 81, so the path, threshold and
            ' port below become "playback81", "1081" and "2081".
            minutes += 7
            picker.Value = Date.Today.AddMinutes(minutes)
        Next
        ' Set after the toggle, so the credentials are on whatever state the toggle left them in.
        frm.chkUseEmailCredentials.Checked = True
        frm.txtEmailUsername.Text = "recorder"
        frm.txtEmailPassword.Text = "Studio 7"
        frm.cboPlaybackPathRoot.Text = "playback" & minutes
        ' Moves to the next entry and wraps to the first, so the value always differs from the
        ' stored one. A SelectedIndex of -1 becomes 0.
        frm.cboLogProcessorInterval.SelectedIndex = (frm.cboLogProcessorInterval.SelectedIndex + 1) Mod frm.cboLogProcessorInterval.Items.Count
        ' The Mod 3 keeps the index within the first three entries.
        frm.cboPriority.SelectedIndex = (frm.cboPriority.SelectedIndex + 1) Mod 3
        ' Steps the value within 1 to 20, so it always changes: 5 becomes 6 and 20 becomes 1.
        frm.updLogProcessorConcurrency.Value = frm.updLogProcessorConcurrency.Value Mod 20 + 1
        frm.txtDisks.Text = "/srv,/var"
        frm.txtDiskSizeThreshold.Text = CStr(1000 + minutes)
        frm.txtMailServer.Text = "127.0.0.1"
        frm.txtEmailPort.Text = CStr(2000 + minutes)
        frm.txtFromEmail.Text = "recorder@studio.test"
        ' Taken after every edit and before OK, so it is exactly what the reopened window must
        ' show.
        Dim saved = Settings(frm)

        frm.cmdOK.PerformClick()
        ' A successful OK both saves and closes; if the save were stopped, the window would still
        ' be open here.
        Assert.True(frm.IsDisposed)

        Using reopened = OpenOptions()
            ' Comparing the full lists shows that every edited control came back from storage
            ' unchanged.
            Assert.Equal(saved, Settings(reopened))
            ' The e-mail switches go back as they were, for the service's tests.
            ToggleCheckBoxes(reopened)
            reopened.cmdOK.PerformClick()
        End Using
        ' The timer is stopped before the check, so no box can be answered after it.
        answers.Dispose()
        Assert.Empty(messages)
    End Sub

    <Fact>
    Public Sub AddedHardwareServerTestsOKAndOneALogSubscribesCannotBeRemoved()
        Dim port = FreePort()
        Dim devices = Path.Combine(Path.GetTempPath, $"devices-{Guid.NewGuid}.xml")
        ' Each run gets its own empty device list file, named with a GUID.
        File.WriteAllText(devices, "<devices/>")
        Dim messages As New List(Of String)
        ' The service runs under mono in console mode on a free port, with its standard output
        ' redirected so the test can wait for the line it prints when it starts.
        Using service = Process.Start(New ProcessStartInfo("mono", $"""{Path.Combine(Folder, "BrHardCoreService5.exe")}"" /CONSOLE /PORT={port} ""/DEVICES={devices}""") With {.UseShellExecute = False, .RedirectStandardOutput = True}),
              frm = OpenOptions(), answers = AnswerMessages(messages)
            Try
                ' ReadLine blocks until that first line arrives, so the service is up before the
                ' dialog tests the connection.
                Assert.StartsWith("Hardware service on", service.StandardOutput.ReadLine())
                ' The port in the name keeps it distinct from servers left by earlier runs, so the
                ' Single lookup below finds exactly this one.
                Dim name = "Studio " & port
                Dim okWithoutDescription = True
                Using dialog = WhenShown("frmHardwareServer", Sub(f)
                                                                  Dim server = CType(f, frmHardwareServer)
                                                                  ' The description is cleared first so the state of
                                                                  ' OK can be recorded without one, after a successful
                                                                  ' connection test; the success box that the test
                                                                  ' shows is answered and recorded by AnswerMessages.
                                                                  server.txtDescription.Text = ""
                                                                  server.txtAddress.Text = "127.0.0.1:" & port
                                                                  server.cmdTestConnection.PerformClick()
                                                                  okWithoutDescription = server.cmdOK.Enabled
                                                                  server.txtDescription.Text = name
                                                                  ' OK with the description filled in closes the
                                                                  ' dialog, which lets the Click below return.
                                                                  server.cmdOK.PerformClick()
                                                              End Sub)
                    ' Click blocks inside the dialog until the timer's action presses OK.
                    Click(frm.cmdAddHardware)
                End Using
                ' Exactly one message was shown, so saving the new server raised no box.
                Assert.Equal({"Successfully connected to Hardware Server.  Test succeeded."}, messages)
                Assert.False(okWithoutDescription)
                ' The service's tests leave a disk threshold beyond the Int32 that the window saves.
                frm.txtDiskSizeThreshold.Text = "2048"
                ' Apply saves without closing, so the same window is used for the remaining steps.
                frm.cmdApply.PerformClick()
                Dim item = frm.lvwHardwareServers.Items.Cast(Of ListViewItem).Single(Function(i) i.Text = name)

                Click(frm.cmdTestServers)
                ' The server test completes later; WaitFor pumps messages until the third column
                ' reads OK and Remove has become enabled.
                Assert.True(WaitFor(Function() item.SubItems(2).Text = "OK" AndAlso frm.cmdRemoveHardware.Enabled))
                Assert.Equal(1, item.ImageIndex)

                ' The list item's Tag holds the server's record; its Reference is the ID that the
                ' HardwareSubs row must point to.
                Dim serverId = CType(item.Tag, HardwareServiceCore5.ServerInfo).Reference
                Dim root = Directory.CreateDirectory(Path.Combine(Path.GetTempPath, "opts" & Guid.NewGuid.ToString("N"))).FullName
                Using conn As New SqlConnection(ConnStr), cmd As New SqlCommand("USE MyriadLogging;INSERT INTO [Log] ([Name],[StreamType],[Channels],[RootDirectory],[RequestedState]) VALUES (@Name,2,3,@Root,0);INSERT INTO [HardwareSubs] ([LogId],[ServerID],[RemoteLineIndex]) VALUES (SCOPE_IDENTITY(),@ServerID,1)", conn)
                    conn.Open()
                    cmd.Parameters.AddWithValue("@Name", name)
                    cmd.Parameters.AddWithValue("@Root", root)
                    cmd.Parameters.AddWithValue("@ServerID", serverId)
                    cmd.ExecuteNonQuery()
                End Using
                item.Selected = True
                Click(frm.cmdRemoveHardware)
                ' The refusal is checked through the last message box text and the item's presence
                ' in the list.
                Assert.Equal("This Hardware Server cannot be removed as it is in use.", messages.Last)
                Assert.Contains(item, frm.lvwHardwareServers.Items.Cast(Of ListViewItem))
            Finally
                ' The service is killed even when an assertion fails; the Using block then
                ' disposes the process object, the window and the timer.
                service.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub RecipientAddedThroughItsWindowReceivesTheTestEmailAndAnInvalidAddressIsRefused()
        Dim port = FreePort()
        ' Only a path; the SMTP process creates the folder, and the wait further down treats its
        ' existence as the sign that the process is running.
        Dim mail = Path.Combine(Path.GetTempPath, "opts" & Guid.NewGuid.ToString("N"))
        Dim messages As New List(Of String)
        Using smtp = Process.Start(New ProcessStartInfo(Path.Combine(Folder, "SmtpStandIn.exe"), $"/PORT={port} /FOLDER=""{mail}""") With {.UseShellExecute = False}),
              frm = OpenOptions(), answers = AnswerMessages(messages)
            Try
                ' These values are set on the open window and not applied or saved.
                frm.txtMailServer.Text = "127.0.0.1"
                frm.txtEmailPort.Text = CStr(port)
                frm.txtFromEmail.Text = "recorder@studio.test"
                frm.chkUseEmailCredentials.Checked = False
                frm.chkEmailSSL.Checked = False
                ' Stays at its default, None, unless the dialog sets a result.
                Dim refused As DialogResult
                Using dialog = WhenShown("frmEmailAddress", Sub(f)
                                                                Dim recipient = CType(f, frmEmailAddress)
                                                                recipient.txtName.Text = "Engineer"
                                                                ' The address has no @, so the first OK must be
                                                                ' refused.
                                                                recipient.txtAddress.Text = "engineer.localhost"
                                                                recipient.cmdOK.PerformClick()
                                                                ' A result of None after OK means the dialog stayed
                                                                ' open, and its box text is recorded as the first
                                                                ' message.
                                                                refused = recipient.DialogResult
                                                                recipient.txtAddress.Text = "engineer@studio.test"
                                                                ' The second OK, with a valid address, closes the
                                                                ' dialog.
                                                                recipient.cmdOK.PerformClick()
                                                            End Sub)
                    Click(frm.cmdAddEmail)
                End Using
                Assert.Equal(DialogResult.None, refused)
                ' The new recipient is expected as the last list item, with its address in the
                ' second column.
                Dim address = frm.lvwEmails.Items.Cast(Of ListViewItem).Last.SubItems(1).Text
                Assert.Equal("engineer@studio.test", address)

                Assert.True(WaitFor(Function() Directory.Exists(mail)))
                Using dialog = WhenShown("frmTestEmail", Sub(f)
                                                             CType(f, frmTestEmail).txtAddress.Text = address
                                                             CType(f, frmTestEmail).cmdOK.PerformClick()
                                                         End Sub)
                    Click(frm.cmdSendTestEmail)
                End Using
                ' Both boxes in the order shown: the refusal while adding the recipient, then the
                ' confirmation of sending.
                Assert.Equal({"Please enter a valid email address.", "The test email was sent."}, messages)
                ' Single fails unless exactly one mail file arrived.
                Dim sent = File.ReadAllText(Directory.GetFiles(mail).Single)
                Assert.Contains("engineer@studio.test", sent)
                Assert.Contains("This is a test email", sent)
            Finally
                smtp.Kill()
            End Try
        End Using
    End Sub

End Class
