Imports System.Data.SqlClient
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports GaldeLio.MLCore5
Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' The recorder's user interface (010, MLRecorderUi5.exe) under Xvfb, against the SQL Server stand-in that .ci/run
''' starts. Behind the licence check the tests create its windows themselves and hand them licence features of
''' their own. They share the service tests' collection, as both use the service's endpoint ports and the
''' recorder's path in the registry.
''' </summary>
<Collection("Mail")>
Public Class UiTests

    ''' <summary>
    ''' Handed straight to the windows in place of a checked licence, so each test gets a Pro
    ''' licence with four device logs and four internet logs.
    ''' </summary>
    Private Shared ReadOnly Features As New LicenseFeatures With {.ProductType = ProductTypeEnum.Pro, .AllowedDeviceLogs = 4, .AllowedNetLogs = 4}

    ''' <summary>
    ''' A stopped internet log in a folder of its own.
    ''' </summary>
    Private Shared Function AddLog(root As String) As Integer
        Directory.CreateDirectory(root)
        ' SCOPE_IDENTITY returns the new row's ID as a decimal, hence CInt; the log takes the last
        ' part of its folder path as its name.
        Return CInt(Execute("USE MyriadLogging;INSERT INTO [Log] ([Name],[StreamType],[DeviceIDOrURL],[Channels],[RootDirectory],[RequestedState]) VALUES (@p0,2,'http://127.0.0.1:1/',3,@p1,0);SELECT SCOPE_IDENTITY()",
                            Path.GetFileName(root), root))
    End Function

    ''' <summary>
    ''' Runs the windows' messages until the value is there.
    ''' </summary>
    Private Shared Function WaitFor(Of T)(value As Func(Of T)) As T
        ' Every wait gives up after 30 seconds.
        Dim until = Date.Now.AddSeconds(30)
        Do
            ' The windows belong to this thread, so their messages, timers and launch work only
            ' move on while it pumps them here.
            Application.DoEvents()
            Dim result = value()
            ' A value counts as there when it is neither Nothing nor False, so the same wait
            ' serves Boolean conditions and lookups of windows.
            If result IsNot Nothing AndAlso Not result.Equals(False) Then Return result
            Threading.Thread.Sleep(20)
        Loop While Date.Now < until
        ' After the deadline one last value is returned, and the caller's assert then fails on it.
        Return value()
    End Function

    Private Shared Function OnEachTick(action As Action) As Timer
        ' A Windows Forms timer ticks on this thread, and only while its messages are pumped, by
        ' WaitFor or by a modal window's loop, so the action can touch the controls directly;
        ' disposing the timer stops it.
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub() action()
        timer.Start()
        Return timer
    End Function

    ''' <summary>
    ''' The visible window of that type that this test's thread shows.
    ''' </summary>
    Private Shared Function Shown(typeName As String) As Form
        Return Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Visible AndAlso Not f.InvokeRequired AndAlso f.GetType.Name = typeName)
    End Function

    ''' <summary>
    ''' Answers the message boxes as they come with the answers in turn, keeping their texts, until the timer it
    ''' returns is disposed.
    ''' </summary>
    Private Shared Function AnswerMessages(texts As List(Of String), ParamArray answers() As DialogResult) As Timer
        ' Boxes already answered are remembered so that a box still closing is not answered twice;
        ' their count picks the next answer, so with Yes then OK the first box gets Yes, the
        ' second OK, and a third is left alone.
        Dim answered As New HashSet(Of Form)
        Return OnEachTick(Sub()
                              Dim box = Shown("MessageBoxForm")
                              If box Is Nothing OrElse answered.Contains(box) OrElse answered.Count = answers.Length Then Exit Sub
                              ' The box's text is read from its non-public msgbox_text field by
                              ' reflection.
                              texts.Add(CStr(box.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
                              ' Setting DialogResult closes the modal box, which ends its message
                              ' loop.
                              box.DialogResult = answers(answered.Count)
                              answered.Add(box)
                          End Sub)
    End Function

    ''' <summary>
    ''' Starts the launch window and returns the main window it opens; a message on the way fails the test.
    ''' </summary>
    Private Shared Function OpenMainWindow(launch As frmLaunchChecks) As frmMain
        Dim messages As New List(Of String)
        ' OK closes any box that appears, so the test cannot hang on one, while the recorded text
        ' still fails the test through the check below.
        Using answer = AnswerMessages(messages, DialogResult.OK)
            launch.Show()
            ' The launch checks run while this wait pumps messages, until a visible main window
            ' made on this thread appears.
            Dim main = WaitFor(Function() Application.OpenForms.OfType(Of frmMain).FirstOrDefault(Function(f) f.Visible AndAlso Not f.InvokeRequired))
            Assert.Empty(messages)
            Return main
        End Using
    End Function

    <Fact>
    Public Sub LaunchChecksOpenTheMainWindowWithAPanelPerLog()
        ' Names unique to this run keep the checks below from matching logs left in the shared
        ' database by other tests.
        Dim names = {"UI " & Guid.NewGuid.ToString("N"), "UI " & Guid.NewGuid.ToString("N")}
        names.ToList.ForEach(Sub(n) AddLog(Path.Combine(Path.GetTempPath, n)))

        Dim launch As New frmLaunchChecks(Features)
        Dim main = OpenMainWindow(launch)
        Try
            Assert.False(launch.Visible)
            ' Membership rather than equality is checked, since the database can hold other logs,
            ' each with a panel and a tile of its own.
            Dim panels = main.pnlLogs.Controls.OfType(Of UUIStream).Select(Function(p) p.Stream.BaseStream.Name).ToList
            Dim tiles = main.ctlOverview.Controls.OfType(Of UOverviewItem).Select(Function(t) t.Stream.BaseStream.Name).ToList
            Assert.All(names, Sub(n) Assert.Contains(n, panels))
            Assert.All(names, Sub(n) Assert.Contains(n, tiles))
        Finally
            ' Closing in Finally keeps a failed assert from leaving the main window open for the
            ' next tests.
            main.Close()
        End Try
        ' The launch window, the application's main form when the program starts it, closes with the main window.
        Assert.True(launch.IsDisposed)
    End Sub

    <Fact>
    Public Sub PanelShowsTheLogsStateAndStartingItLaunchesItsRecorder()
        ' The service finds the recorder through the registry's ConsolePath: here a script that notes its arguments.
        Dim root = Path.Combine(Path.GetTempPath, "ui" & Guid.NewGuid.ToString("N"))
        Dim id = AddLog(root)
        Dim recorder = Path.Combine(root, "MLRecorderInstance5.exe")
        ' The script writes its process ID and arguments to a file named after itself plus .args,
        ' then loops so it stays running.
        File.WriteAllText(recorder, "#!/bin/sh" & vbLf & "echo $$ ""$@"" > ""$0.args""" & vbLf & "while :; do sleep 1; done" & vbLf)
        Process.Start("chmod", $"+x ""{recorder}""").WaitForExit()
        Using key = Registry.LocalMachine.CreateSubKey("SOFTWARE\GaldeLio\Myriad Logging v5\Server")
            ' The trailing separator matters, since the recorder's file name is appended to this
            ' path.
            key.SetValue("ConsolePath", root & Path.DirectorySeparatorChar)
        End Using

        ' The 3000 given here is the value that reappears as /CS=3000 in the recorder's arguments
        ' below.
        Using log As New RuntimeStream(ConnStr, id, Path.GetFileName(root), root, LoggingAudioFormat.StreamType.NetworkStream, 3000)
            log.Initialise()
            Dim main = OpenMainWindow(New frmLaunchChecks(Features))
            Try
                Dim panel = main.pnlLogs.Controls.OfType(Of UUIStream).Single(Function(p) p.Stream.BaseStream.ID = id)
                ' The start button only shows once the panel has reached the service.
                Assert.True(WaitFor(Function() panel.cmdStart.Visible AndAlso panel.cmdStart.Enabled), "The panel did not connect.")
                Assert.Equal(Drawing.Color.LimeGreen, panel.pnlServiceConnection.BackColor)
                Assert.Equal("Stopped", panel.tipMain.GetToolTip(panel.pnlStatus))

                Dim messages As New List(Of String)
                ' The click shows its question modally and this timer answers Yes inside that
                ' box's loop, so the box is closed before PerformClick returns and the timer is
                ' disposed.
                Using answer = AnswerMessages(messages, DialogResult.Yes)
                    panel.cmdStart.PerformClick()
                End Using
                Assert.True(WaitFor(Function() File.Exists(recorder & ".args") AndAlso panel.cmdStop.Enabled), "The log did not start.")
                ' Contains rather than Equal, because the file begins with the script's process
                ' ID.
                Assert.Contains($"/LR={id} /CS=3000", File.ReadAllText(recorder & ".args"))
                Assert.Equal("Recording", panel.tipMain.GetToolTip(panel.pnlStatus))

                ' A pending state comes from the service on a WCF thread; the framework's own check refuses a cross-thread call.
                Dim check = Control.CheckForIllegalCrossThreadCalls
                ' The check is made to throw on any direct control access from another thread, and
                ' Wait rethrows that failure here, so the test proves the panel marshals the
                ' change.
                Control.CheckForIllegalCrossThreadCalls = True
                Try
                    Task.Run(Sub() panel.LogStateChanged(LogState.StopPending)).Wait()
                Finally
                    ' The setting is shared by the whole process, so it is put back even when the
                    ' call fails.
                    Control.CheckForIllegalCrossThreadCalls = check
                End Try
                ' The marshalled update only lands once WaitFor pumps this thread's messages.
                Assert.True(WaitFor(Function() Not panel.cmdStop.Enabled), "The pending state did not show.")
            Finally
                main.Close()
                ' The window closes before the log stops and ends, and the log's Using then
                ' disposes it.
                log.Stop()
                log.Terminate()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub PeakBarWiderThanItsImageIsColouredToItsRightEdge()
        Using image As New Drawing.Bitmap(16, 16), drawn As New Drawing.Bitmap(40, 100), bar As New MLRecorderPeakBar With {.Size = drawn.Size, .VUImage = image, .Value = 1}
            Using g = Drawing.Graphics.FromImage(image)
                g.Clear(Drawing.Color.Lime)
            End Using
            bar.DrawToBitmap(drawn, New Drawing.Rectangle(Drawing.Point.Empty, drawn.Size))
            Assert.Equal(Drawing.Color.Lime.ToArgb, drawn.GetPixel(30, 50).ToArgb)
        End Using
    End Sub

    <Fact>
    Public Sub RemoveLogDeletesTheLogThroughTheService()
        Dim root = Path.Combine(Path.GetTempPath, "ui" & Guid.NewGuid.ToString("N"))
        Dim id = AddLog(root)
        ' A service runtime started in this process, holding the log, carries out the removal the
        ' window asks for.
        Using runtime As New Runtime
            Assert.True(runtime.Start())
            Dim log As New RuntimeStream(ConnStr, id, Path.GetFileName(root), root, LoggingAudioFormat.StreamType.NetworkStream, 3000)
            log.Initialise()
            runtime.Logs.Add(log)

            Dim main = OpenMainWindow(New frmLaunchChecks(Features))
            Dim messages As New List(Of String)
            Try
                ' Each message box shown inside the handler runs its own loop, which ticks this
                ' timer again; the flag keeps the handler from starting the removal twice.
                Dim removing = False
                Using dialog = OnEachTick(Sub()
                                              Dim frm = TryCast(Shown("frmRemoveLog"), frmRemoveLog)
                                              If frm Is Nothing OrElse removing Then Exit Sub
                                              removing = True
                                              ' The list is read when it drops down.
                                              GetType(ComboBox).GetMethod("OnDropDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(frm.cboLog, {EventArgs.Empty})
                                              frm.cboLog.SelectedValue = id
                                              ' Yes confirms the removal and OK closes the message
                                              ' that follows, which is why exactly two messages
                                              ' are expected below.
                                              Using answers = AnswerMessages(messages, DialogResult.Yes, DialogResult.OK)
                                                  frm.cmdRemove.PerformClick()
                                              End Using
                                              ' Closing the dialog lets the menu click return.
                                              frm.Close()
                                          End Sub)
                    main.mnuRemoveLog.PerformClick()
                End Using
                ' The row is not deleted: the service sets its RequestedState to LogState.Deleted,
                ' and this wait polls for that.
                Assert.True(WaitFor(Function() CInt(Execute("USE MyriadLogging;SELECT [RequestedState] FROM [Log] WHERE [ID] = @p0", id)) = LogState.Deleted))
                Assert.DoesNotContain(id, main.pnlLogs.Controls.OfType(Of UUIStream).Select(Function(p) p.Stream.BaseStream.ID))
                Assert.DoesNotContain(id, main.ctlOverview.Controls.OfType(Of UOverviewItem).Select(Function(t) t.Stream.BaseStream.ID))
                Assert.Equal(2, messages.Count)
            Finally
                main.Close()
                ' The runtime is stopped and ended before its Using disposes it.
                runtime.Stop(True)
                runtime.Terminate()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub PasswordAcceptsTheStoredPasswordAndRefusesAnother()
        Using conn As New SqlConnection(ConnStr)
            conn.Open()
            ' The password is stored as the plain text 12345, as the first databases held it.
            WriteSettingToDatabase(conn, "Application.SettingsPassword", "12345", "12345")
        End Using
        ' The first databases held the password in plain text; a change stores it encrypted.
        Dim messages As New List(Of String)
        ' The OK answer closes any box the change raises, so the click cannot block the test.
        Using frm As New frmPassword(frmPassword.ModeEnum.Change, "12345", ConnStr), answer = AnswerMessages(messages, DialogResult.OK)
            frm.Show()
            frm.txtExistingPassword.Text = "12345"
            frm.txtNewPassword.Text = "Studio 7"
            frm.txtConfirmNewPassword.Text = "Studio 7"
            frm.cmdOK.PerformClick()
            ' A DialogResult of OK shows the change was accepted.
            Assert.Equal(DialogResult.OK, frm.DialogResult)
        End Using
        Dim stored = CStr(Execute("USE MyriadLogging;SELECT [Value] FROM [SettingsV5] WHERE [Item] = 'Application.SettingsPassword'"))
        ' Only proves the new password was not stored as its plain text.
        Assert.NotEqual("Studio 7", stored)

        ' The dialog stays open after a wrong password and closes with OK on the right one.
        Dim typed As New Queue(Of String)({"studio 7", "Studio 7"})
        Using frm As New frmPassword(frmPassword.ModeEnum.Enter, stored, ConnStr), answer = AnswerMessages(messages, DialogResult.OK),
              typing = OnEachTick(Sub()
                                      ' Nothing is typed while the window is hidden or a message
                                      ' box is up, so the right password goes in only after the
                                      ' Incorrect password. box has been answered.
                                      If Not frm.Visible OrElse Shown("MessageBoxForm") IsNot Nothing OrElse typed.Count = 0 Then Exit Sub
                                      frm.txtEnterPassword.Text = typed.Dequeue
                                      frm.cmdOK.PerformClick()
                                  End Sub)
            ' ShowDialog's own message loop drives both timers until the right password closes the
            ' window.
            Assert.Equal(DialogResult.OK, frm.ShowDialog())
        End Using
        Assert.Empty(typed)
        ' Only the wrong entry raised a message, since the right one closed the dialog without
        ' one.
        Assert.Equal({"Incorrect password."}, messages)
    End Sub

    <Fact>
    Public Sub WithTheRefusingLicenceTheProgramEndsAfterItsLicenceQuestion()
        ' The real program starts without the tests' features, so its licence question comes up.
        Using ui = Process.Start(New ProcessStartInfo("mono", Path.Combine(Folder, "MLRecorderUi5.exe")) With {.UseShellExecute = False})
            Try
                ' The question's window bears the program's name; Enter gives its default answer, No.
                Using xdo = Process.Start(New ProcessStartInfo("xdotool", "search --sync --onlyvisible --name ^MLRecorderUi5$ key --window %1 Return") With {.UseShellExecute = False})
                    Dim answered = xdo.WaitForExit(60000)
                    ' A search that never finds the window is killed so it does not outlive the
                    ' test.
                    If Not answered Then xdo.Kill()
                    Assert.True(answered, "The licence question did not appear.")
                End Using
                Assert.True(ui.WaitForExit(30000), "The program did not end.")
                Assert.Equal(0, ui.ExitCode)
            Finally
                ' A program still running is killed so that its windows and ports do not reach
                ' later tests.
                If Not ui.HasExited Then ui.Kill()
            End Try
        End Using
    End Sub

End Class
