Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports GaldeLio.MLCore5
Imports Xunit

''' <summary>
''' The log settings window (010 frmStream) under Xvfb, against the SQL Server stand-in that .ci/run starts, filled
''' in through its controls. Behind the licence check the tests hand the user interface licence features of their
''' own. They share the service tests' collection, as saving tells the service's global endpoint.
''' </summary>
<Collection("Mail")>
Public Class LogSettingsTests

    ''' <summary>
    ''' The tests type this address into the form and expect it back unchanged from DeviceIDOrURL
    ''' and from txtURL.
    ''' </summary>
    Private Const Url As String = "http://127.0.0.1:1/stream"

    Public Sub New()
        ' xUnit builds a new instance for each test, so every test first passes the licence check
        ' with a Pro product and four device and four network logs. The form is disposed at once.
        Using New frmLaunchChecks(New LicenseFeatures With {.ProductType = ProductTypeEnum.Pro, .AllowedDeviceLogs = 4, .AllowedNetLogs = 4})
        End Using
    End Sub

    ''' <summary>
    ''' Runs the action on the window of that type as soon as a modal loop shows it.
    ''' </summary>
    Private Shared Sub WhenShown(typeName As String, action As Action(Of Form))
        ' A WinForms timer ticks on the UI thread only while a message loop runs, such as the
        ' modal loop of a dialog opened by a click. It checks every 50 ms and keeps running until
        ' a matching window appears.
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   Dim form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Visible AndAlso f.GetType.Name = typeName)
                                   If form Is Nothing Then Exit Sub
                                   ' The timer is disposed before the action runs, so the action
                                   ' fires once. Each dialog therefore needs its own WhenShown
                                   ' call.
                                   timer.Dispose()
                                   action(form)
                               End Sub
        timer.Start()
    End Sub

    Private Shared Sub AnswerMessage(texts As List(Of String))
        WhenShown("MessageBoxForm", Sub(box)
                                        ' The message text is read from the box's private field by
                                        ' reflection. Setting DialogResult closes the modal box,
                                        ' so the click that opened it can return.
                                        texts.Add(CStr(box.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
                                        box.DialogResult = DialogResult.OK
                                    End Sub)
    End Sub

    Private Shared Function NewLog(name As String, root As String) As frmStream
        Dim frm As New frmStream
        ' The new log is a network stream log, and the form is shown before its fields are filled
        ' in.
        frm.NewLog(LoggingAudioFormat.StreamType.NetworkStream)
        frm.Show()
        frm.txtName.Text = name
        frm.txtArchiveFolder.Text = root
        frm.txtURL.Text = Url
        Return frm
    End Function

    <Fact>
    Public Sub NewInternetLogIsSavedWithItsFormatsSilenceAndHardwareAndShownAgain()
        Dim name = "Settings " & Guid.NewGuid.ToString("N")
        Dim serverId = CInt(Execute("USE MyriadLogging;INSERT INTO [HardwareServers] ([Address],[Description]) VALUES ('127.0.0.1',@p0);SELECT SCOPE_IDENTITY()", name))
        Dim id As Integer
        Using frm = NewLog(name, Path.Combine(Path.GetTempPath, name))
            frm.tabMain.SelectedIndex = 1
            ' The handler is armed before the click, because PerformClick opens a modal dialog and
            ' doesn't return until that dialog closes.
            WhenShown("frmAudioFormat", Sub(f)
                                            Dim picker = DirectCast(f, frmAudioFormat)
                                            picker.cboFormat.SelectedItem = "MP3"
                                            picker.cboBitRate.SelectedItem = "64 kbps"
                                            picker.cmdOK.PerformClick()
                                        End Sub)
            frm.cmdEditProduction.PerformClick()
            Dim size = frm.lblTotalDiskSize.Text
            frm.txtStandardDays.Text = "3"
            ' Changing the standard days must change the disk size estimate.
            Assert.NotEqual(size, frm.lblTotalDiskSize.Text)

            frm.tabMain.SelectedIndex = 4
            frm.chkSilenceDetection.Checked = True
            frm.tbSilenceVolumeThreshold.Value = 25
            frm.txtSilenceStartTrigger.Text = "15"
            frm.cboSilentChannels.SelectedIndex = 0

            frm.tabMain.SelectedIndex = 3
            WhenShown("frmHardwareLine", Sub(f)
                                             Dim picker = DirectCast(f, frmHardwareLine)
                                             picker.cboServer.SelectedItem = name & " (127.0.0.1)"
                                             picker.txtDeviceIndex.Text = "1"
                                             picker.txtLineIndex.Text = "2"
                                             picker.txtLocalName.Text = "Studio door"
                                             picker.cmdOK.PerformClick()
                                         End Sub)
            frm.cmdAddHardwareLine.PerformClick()

            frm.cmdSave.PerformClick()
            Assert.Equal(DialogResult.OK, frm.DialogResult)
            id = frm.Stream.BaseStream.ID
        End Using

        ' StandardiseAfterHours is stored in hours: the 3 days typed above become 3 × 24 = 72.
        Assert.Equal({"2", Url, "72"}, {"StreamType", "DeviceIDOrURL", "StandardiseAfterHours"}.Select(Function(c) Execute($"USE MyriadLogging;SELECT [{c}] FROM [Log] WHERE [ID] = @p0", id).ToString))
        Dim setting = Function(n As String) CStr(Execute("USE MyriadLogging;SELECT [Value] FROM [LogSettings] WHERE [LogId] = @p0 AND [Name] = @p1", id, n))
        Assert.Equal(New LoggingAudioFormat(LoggingAudioFormat.FileFormat.MP3, LoggingAudioFormat.AudioChannels.Stereo, LoggingAudioFormat.AudioFrequency.Hz44100,
                                            LoggingAudioFormat.AudioBitsPerSample.br16Bit, LoggingAudioFormat.AudioBitRate.Kbps_64), LoggingAudioFormat.FromString(setting("Audio.ProductionFormat")))
        Assert.NotEqual(0, Val(setting("SilenceDetector.Enabled")))
        ' The first entry of cboSilentChannels is stored as "1".
        Assert.Equal({"25", "15", "1"}, {"Threshold", "StartTrigger", "Channels"}.Select(Function(n) setting("SilenceDetector." & n)))
        Assert.Equal("Studio door", Execute("USE MyriadLogging;SELECT [LocalLineName] FROM [HardwareSubs] WHERE [LogId] = @p0 AND [ServerID] = @p1 AND [RemoteLineIndex] = 2", id, serverId))

        Using frm As New frmStream
            frm.LoadDetails(id)
            frm.Show()
            Assert.Equal({name, Url, "3"}, {frm.txtName.Text, frm.txtURL.Text, frm.txtStandardDays.Text})
            Assert.True(frm.optNetStream.Checked AndAlso frm.chkSilenceDetection.Checked)
            Assert.Equal("MP3, 64 kbps, 44100 Hz, Stereo", frm.lblProductionFormat.Text)
            Assert.Equal(25, frm.tbSilenceVolumeThreshold.Value)
            Assert.Equal("Studio door", frm.lvwHardware.Items.Cast(Of ListViewItem).Single.SubItems(4).Text)
            ' A freshly loaded form with no edits keeps Save disabled.
            Assert.False(frm.cmdSave.Enabled)

            ' A hardware line that another user removed meanwhile can't be saved: the save says so and stays open.
            Execute("USE MyriadLogging;DELETE FROM [HardwareSubs] WHERE [LogId] = @p0", id)
            ' Editing a field enables Save, while the HardwareSubs row the form expects has
            ' already been deleted.
            frm.txtStandardDays.Text = "4"
            Dim messages As New List(Of String)
            AnswerMessage(messages)
            frm.cmdSave.PerformClick()
            ' DialogResult None means the form stayed open after the refused save.
            Assert.Equal(DialogResult.None, frm.DialogResult)
            Assert.StartsWith("The Log could not be saved:", messages.Single)
        End Using
    End Sub

    <Fact>
    Public Sub SaveIsRefusedWithoutANameOrWithARelativeFolder()
        Dim name = "Refused " & Guid.NewGuid.ToString("N")
        Dim messages As New List(Of String)
        ' The empty name makes the first save fail.
        Using frm = NewLog("", Path.Combine(Path.GetTempPath, name))
            AnswerMessage(messages)
            frm.cmdSave.PerformClick()
            frm.txtName.Text = name
            frm.txtArchiveFolder.Text = Path.Combine("logs", name)
            ' A relative folder shows the warning label as soon as it is typed, before any save.
            Assert.True(frm.lblInvalidLogDir.Visible)
            ' A second AnswerMessage is needed because the first one's timer is gone after
            ' answering one box.
            AnswerMessage(messages)
            frm.cmdSave.PerformClick()
            Assert.Equal(DialogResult.None, frm.DialogResult)
        End Using
        ' Both refusals arrive in this order, and the count below shows that no Log row with the
        ' name was written.
        Assert.Equal({"You must enter a name for the Log.", "You must enter the full path of the folder that the Log records into."}, messages)
        Assert.Equal(0, CInt(Execute("USE MyriadLogging;SELECT COUNT(*) FROM [Log] WHERE [Name] = @p0", name)))
    End Sub

End Class
