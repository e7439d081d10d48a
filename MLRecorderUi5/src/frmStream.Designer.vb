Partial Class frmStream
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmStream))
        Me.lblBannerText = New System.Windows.Forms.Label()
        Me.tabMain = New System.Windows.Forms.TabControl()
        Me.lblDBID = New System.Windows.Forms.Label()
        Me.lblSaving = New System.Windows.Forms.Label()
        Me.cmdSave = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.txtName = New GaldeLio.USelectTextBox()
        Me.lblDescription = New System.Windows.Forms.Label()
        Me.txtDescription = New System.Windows.Forms.TextBox()
        Me.chkAutostart = New System.Windows.Forms.CheckBox()
        Me.fraDestination = New System.Windows.Forms.GroupBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtArchiveFolder = New System.Windows.Forms.TextBox()
        Me.cmdDestDir = New System.Windows.Forms.Button()
        Me.lblInvalidLogDir = New System.Windows.Forms.Label()
        Me.lblShareLogDir = New System.Windows.Forms.Label()
        Me.txtNetworkShare = New GaldeLio.USelectTextBox()
        Me.cmdCreateShare = New System.Windows.Forms.Button()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.pnlProductionFormatColour = New System.Windows.Forms.Panel()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.lblProductionFormat = New System.Windows.Forms.Label()
        Me.cmdEditProduction = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lblFormatFormat = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.lblFormatFreq = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.lblFormatChannels = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.lblFormatSampleSize = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.lblFormatKbps = New System.Windows.Forms.Label()
        Me.fraCreatePreviews = New System.Windows.Forms.GroupBox()
        Me.chkCreatePreviews = New System.Windows.Forms.CheckBox()
        Me.pnlPreviewFormatColour = New System.Windows.Forms.Panel()
        Me.lblPreviewFormat = New System.Windows.Forms.Label()
        Me.cmdEditPreviewFormat = New System.Windows.Forms.Button()
        Me.fraArchivePeriods = New System.Windows.Forms.GroupBox()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.chkStandardFormat = New System.Windows.Forms.CheckBox()
        Me.pnlStandardFormatColour = New System.Windows.Forms.Panel()
        Me.lblStandardFormat = New System.Windows.Forms.Label()
        Me.cmdEditStandard = New System.Windows.Forms.Button()
        Me.lblConvertStandard = New System.Windows.Forms.Label()
        Me.txtStandardDays = New GaldeLio.USelectTextBox()
        Me.lblStandardDays = New System.Windows.Forms.Label()
        Me.txtStandardHours = New GaldeLio.USelectTextBox()
        Me.lblStandardHours = New System.Windows.Forms.Label()
        Me.GroupBox5 = New System.Windows.Forms.GroupBox()
        Me.chkArchiveFormat = New System.Windows.Forms.CheckBox()
        Me.pnlArchiveFormatColour = New System.Windows.Forms.Panel()
        Me.lblArchiveFormat = New System.Windows.Forms.Label()
        Me.cmdEditArchive = New System.Windows.Forms.Button()
        Me.lblConvertArchive = New System.Windows.Forms.Label()
        Me.txtArchiveDays = New GaldeLio.USelectTextBox()
        Me.lblArchiveDays = New System.Windows.Forms.Label()
        Me.txtArchiveHours = New GaldeLio.USelectTextBox()
        Me.lblArchiveHours = New System.Windows.Forms.Label()
        Me.GroupBox9 = New System.Windows.Forms.GroupBox()
        Me.chkDeleteAudio = New System.Windows.Forms.CheckBox()
        Me.lblDelete = New System.Windows.Forms.Label()
        Me.txtDeleteDays = New GaldeLio.USelectTextBox()
        Me.lblDeleteDays = New System.Windows.Forms.Label()
        Me.txtDeleteHours = New GaldeLio.USelectTextBox()
        Me.lblDeleteHours = New System.Windows.Forms.Label()
        Me.GroupBox8 = New System.Windows.Forms.GroupBox()
        Me.lblDiskSpace = New System.Windows.Forms.Label()
        Me.lblSize = New System.Windows.Forms.Label()
        Me.pnlDiskSpaceSize = New System.Windows.Forms.Panel()
        Me.lblTotalDiskSize = New System.Windows.Forms.Label()
        Me.lblTime = New System.Windows.Forms.Label()
        Me.pnlDiskSpaceTime = New System.Windows.Forms.Panel()
        Me.lblTotalDiskTime = New System.Windows.Forms.Label()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.lblSummaryTotals = New System.Windows.Forms.Label()
        Me.pageAudio = New System.Windows.Forms.TabPage()
        Me.fraAudioSource = New System.Windows.Forms.GroupBox()
        Me.PictureBox3 = New System.Windows.Forms.PictureBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.optSoundcard = New System.Windows.Forms.RadioButton()
        Me.optNetStream = New System.Windows.Forms.RadioButton()
        Me.lblCannotChangeSourceType = New System.Windows.Forms.Label()
        Me.fraSourceDevice = New System.Windows.Forms.GroupBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.cboSourceDevice = New System.Windows.Forms.ComboBox()
        Me.cboRecordChannels = New System.Windows.Forms.ComboBox()
        Me.fraSourceURL = New System.Windows.Forms.GroupBox()
        Me.PictureBox4 = New System.Windows.Forms.PictureBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtURL = New GaldeLio.USelectTextBox()
        Me.cmdTest = New System.Windows.Forms.Button()
        Me.fraMetadata = New System.Windows.Forms.GroupBox()
        Me.chkMetadata = New System.Windows.Forms.CheckBox()
        Me.lblMetadataFormat = New System.Windows.Forms.Label()
        Me.txtMetadataFormat = New System.Windows.Forms.TextBox()
        Me.cmdNetMetadataQuery = New System.Windows.Forms.Button()
        Me.lblMetadataItems = New System.Windows.Forms.Label()
        Me.lstMetadataFields = New System.Windows.Forms.ListBox()
        Me.chkOnlyLogMetadataOnChange = New System.Windows.Forms.CheckBox()
        Me.tabPageHardware = New System.Windows.Forms.TabPage()
        Me.fraHardware = New System.Windows.Forms.GroupBox()
        Me.lblConfigureHW = New System.Windows.Forms.Label()
        Me.lvwHardware = New System.Windows.Forms.ListView()
        Me.cmdAddHardwareLine = New System.Windows.Forms.Button()
        Me.cmdEditHardwareLine = New System.Windows.Forms.Button()
        Me.cmdRemoveHardwareLine = New System.Windows.Forms.Button()
        Me.cmdHwLineMoveUp = New System.Windows.Forms.Button()
        Me.cmdHwLineMoveDown = New System.Windows.Forms.Button()
        Me.cmdDeviceStatus = New System.Windows.Forms.Button()
        Me.lblQueryingServer = New System.Windows.Forms.Label()
        Me.cmdCancelHWCheck = New System.Windows.Forms.Button()
        Me.fraNoHardware = New System.Windows.Forms.GroupBox()
        Me.lblNoHardware = New System.Windows.Forms.Label()
        Me.colServer = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colDevice = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colLine = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colRemoteName = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colLocalName = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colCapture = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colDisplay = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colStatus = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.tabPageSilence = New System.Windows.Forms.TabPage()
        Me.fraSilence = New System.Windows.Forms.GroupBox()
        Me.chkSilenceDetection = New System.Windows.Forms.CheckBox()
        Me.lblSilenceThreshold = New System.Windows.Forms.Label()
        Me.lblVolumeBelow = New System.Windows.Forms.Label()
        Me.tbSilenceVolumeThreshold = New System.Windows.Forms.TrackBar()
        Me.lblVolumeAbove = New System.Windows.Forms.Label()
        Me.lblSilenceVolume = New System.Windows.Forms.Label()
        Me.lblTriggerStart = New System.Windows.Forms.Label()
        Me.txtSilenceStartTrigger = New GaldeLio.USelectTextBox()
        Me.lblTriggerEnd = New System.Windows.Forms.Label()
        Me.txtSilenceEndTrigger = New GaldeLio.USelectTextBox()
        Me.lblSilentChannels = New System.Windows.Forms.Label()
        Me.cboSilentChannels = New System.Windows.Forms.ComboBox()
        Me.chkPulseHardwareLine = New System.Windows.Forms.CheckBox()
        Me.lblPulseSeconds = New System.Windows.Forms.Label()
        Me.txtPulseSilenceAlarm = New GaldeLio.USelectTextBox()
        Me.cmdChangePulseHardwareLine = New System.Windows.Forms.Button()
        Me.lblHardwareServerCap = New System.Windows.Forms.Label()
        Me.lblPulseHardwareServer = New System.Windows.Forms.Label()
        Me.lblPulseDeviceCap = New System.Windows.Forms.Label()
        Me.lblPulseDeviceId = New System.Windows.Forms.Label()
        Me.lblHardwareLineCap = New System.Windows.Forms.Label()
        Me.lblPulseHardwareLine = New System.Windows.Forms.Label()
        Me.lblPulseLineColour = New System.Windows.Forms.Label()
        Me.lblColour = New System.Windows.Forms.Label()
        Me.chkSendSilenceAlarmEmail = New System.Windows.Forms.CheckBox()
        Me.txtSilenceAlarmEmail = New GaldeLio.USelectTextBox()
        Me.chkSendSilenceAlarmAdmin = New System.Windows.Forms.CheckBox()
        Me.tabPageDAB = New System.Windows.Forms.TabPage()
        Me.tabSubMetadata = New System.Windows.Forms.TabControl()
        Me.tabMetaNowPlaying = New System.Windows.Forms.TabPage()
        Me.fraNowPlaying = New System.Windows.Forms.GroupBox()
        Me.chkListenNowPlaying = New System.Windows.Forms.CheckBox()
        Me.lblNowPlayingPort = New System.Windows.Forms.Label()
        Me.txtNowPlayingPort = New System.Windows.Forms.TextBox()
        Me.tabMetaDAB = New System.Windows.Forms.TabPage()
        Me.fraDAB = New System.Windows.Forms.GroupBox()
        Me.chkEnableDAB = New System.Windows.Forms.CheckBox()
        Me.lblDABListenPort = New System.Windows.Forms.Label()
        Me.txtDABPort = New GaldeLio.USelectTextBox()
        Me.lblDABServiceName = New System.Windows.Forms.Label()
        Me.txtDABServiceName = New GaldeLio.USelectTextBox()
        Me.lblDABServicePassword = New System.Windows.Forms.Label()
        Me.txtDABServicePassword = New GaldeLio.USelectTextBox()
        Me.chkDABPassThru = New System.Windows.Forms.CheckBox()
        Me.lblDabPassIP = New System.Windows.Forms.Label()
        Me.txtDABPassThroughIP = New GaldeLio.USelectTextBox()
        Me.lblDABPassPort = New System.Windows.Forms.Label()
        Me.txtDABPassThroughPort = New GaldeLio.USelectTextBox()
        Me.lblDABPassServiceName = New System.Windows.Forms.Label()
        Me.txtDABPassThroughServiceName = New GaldeLio.USelectTextBox()
        Me.lblDABPassServicePass = New System.Windows.Forms.Label()
        Me.txtDABPassThroughServicePassword = New GaldeLio.USelectTextBox()
        Me.chkSendDABLateEmail = New System.Windows.Forms.CheckBox()
        Me.lblDABEmailAfter = New System.Windows.Forms.Label()
        Me.txtDABLateEmailFrequency = New System.Windows.Forms.TextBox()
        Me.lblDABEmailMins = New System.Windows.Forms.Label()
        Me.fraProOnly = New System.Windows.Forms.GroupBox()
        Me.lblProOnly = New System.Windows.Forms.Label()
        Me.tabMetaTwitter = New System.Windows.Forms.TabPage()
        Me.fraTwitter = New System.Windows.Forms.GroupBox()
        Me.chkImportTwitter = New System.Windows.Forms.CheckBox()
        Me.lblTwitterAccounts = New System.Windows.Forms.Label()
        Me.txtTwitterAccounts = New System.Windows.Forms.TextBox()
        Me.tabMetaEPG = New System.Windows.Forms.TabPage()
        Me.fraEPG = New System.Windows.Forms.GroupBox()
        Me.chkImportEPG = New System.Windows.Forms.CheckBox()
        Me.lblEPGPort = New System.Windows.Forms.Label()
        Me.txtEPGPort = New GaldeLio.USelectTextBox()
        Me.chkLateEPGEmail = New System.Windows.Forms.CheckBox()
        Me.lblLateEPGAfter = New System.Windows.Forms.Label()
        Me.txtLateEPGEmailMins = New GaldeLio.USelectTextBox()
        Me.lblLateEPGMins = New System.Windows.Forms.Label()
        Me.dlgDestDir = New System.Windows.Forms.FolderBrowserDialog()
        Me.imgHardware = New System.Windows.Forms.ImageList(Me.components)
        Me.cmsMetadata = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuCopyMetadata = New System.Windows.Forms.ToolStripMenuItem()
        Me.tabMain.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.fraDestination.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.fraCreatePreviews.SuspendLayout()
        Me.fraArchivePeriods.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.GroupBox5.SuspendLayout()
        Me.GroupBox9.SuspendLayout()
        Me.GroupBox8.SuspendLayout()
        Me.pageAudio.SuspendLayout()
        Me.fraAudioSource.SuspendLayout()
        Me.fraSourceDevice.SuspendLayout()
        Me.fraSourceURL.SuspendLayout()
        Me.fraMetadata.SuspendLayout()
        Me.tabPageHardware.SuspendLayout()
        Me.fraHardware.SuspendLayout()
        Me.fraNoHardware.SuspendLayout()
        Me.tabPageSilence.SuspendLayout()
        Me.fraSilence.SuspendLayout()
        Me.tabPageDAB.SuspendLayout()
        Me.tabSubMetadata.SuspendLayout()
        Me.tabMetaNowPlaying.SuspendLayout()
        Me.fraNowPlaying.SuspendLayout()
        Me.tabMetaDAB.SuspendLayout()
        Me.fraDAB.SuspendLayout()
        Me.fraProOnly.SuspendLayout()
        Me.tabMetaTwitter.SuspendLayout()
        Me.fraTwitter.SuspendLayout()
        Me.tabMetaEPG.SuspendLayout()
        Me.fraEPG.SuspendLayout()
        Me.cmsMetadata.SuspendLayout()
        CType(Me.PictureBox3, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox4, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.tbSilenceVolumeThreshold, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        'lblBannerText
        Me.lblBannerText.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblBannerText.BackColor = System.Drawing.Color.Black
        Me.lblBannerText.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblBannerText.ForeColor = System.Drawing.Color.White
        Me.lblBannerText.Padding = New System.Windows.Forms.Padding(2, 0, 0, 0)
        Me.lblBannerText.Location = New System.Drawing.Point(0, 0)
        Me.lblBannerText.Name = "lblBannerText"
        Me.lblBannerText.Size = New System.Drawing.Size(600, 40)
        Me.lblBannerText.Text = "Log Settings"
        Me.lblBannerText.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        'tabMain
        Me.tabMain.Controls.Add(Me.TabPage1)
        Me.tabMain.Controls.Add(Me.TabPage3)
        Me.tabMain.Controls.Add(Me.pageAudio)
        Me.tabMain.Controls.Add(Me.tabPageHardware)
        Me.tabMain.Controls.Add(Me.tabPageSilence)
        Me.tabMain.Controls.Add(Me.tabPageDAB)
        Me.tabMain.Location = New System.Drawing.Point(8, 46)
        Me.tabMain.Name = "tabMain"
        Me.tabMain.SelectedIndex = 0
        Me.tabMain.Size = New System.Drawing.Size(584, 430)
        Me.tabMain.TabIndex = 0
        'TabPage1
        Me.TabPage1.Controls.Add(Me.fraDestination)
        Me.TabPage1.Controls.Add(Me.GroupBox1)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "General"
        'GroupBox1
        Me.GroupBox1.Controls.Add(Me.chkAutostart)
        Me.GroupBox1.Controls.Add(Me.txtDescription)
        Me.GroupBox1.Controls.Add(Me.lblDescription)
        Me.GroupBox1.Controls.Add(Me.txtName)
        Me.GroupBox1.Controls.Add(Me.Label10)
        Me.GroupBox1.Location = New System.Drawing.Point(6, 6)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(564, 150)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.Text = "Log"
        'Label10
        Me.Label10.Location = New System.Drawing.Point(10, 22)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(90, 13)
        Me.Label10.Text = "&Name:"
        'txtName
        Me.txtName.Location = New System.Drawing.Point(110, 19)
        Me.txtName.MaxLength = 50
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(440, 21)
        Me.txtName.TabIndex = 0
        Me.txtName.TextMode = GaldeLio.USelectTextBox.TextModeEnum.Normal
        'lblDescription
        Me.lblDescription.Location = New System.Drawing.Point(10, 49)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(90, 13)
        Me.lblDescription.Text = "&Description:"
        'txtDescription
        Me.txtDescription.Location = New System.Drawing.Point(110, 46)
        Me.txtDescription.Multiline = True
        Me.txtDescription.Name = "txtDescription"
        Me.txtDescription.Size = New System.Drawing.Size(440, 60)
        Me.txtDescription.TabIndex = 1
        'chkAutostart
        Me.chkAutostart.Location = New System.Drawing.Point(110, 116)
        Me.chkAutostart.Name = "chkAutostart"
        Me.chkAutostart.Size = New System.Drawing.Size(440, 17)
        Me.chkAutostart.TabIndex = 2
        Me.chkAutostart.Text = "Start this Log when the Recorder Service starts"
        'fraDestination
        Me.fraDestination.Controls.Add(Me.cmdCreateShare)
        Me.fraDestination.Controls.Add(Me.txtNetworkShare)
        Me.fraDestination.Controls.Add(Me.lblShareLogDir)
        Me.fraDestination.Controls.Add(Me.lblInvalidLogDir)
        Me.fraDestination.Controls.Add(Me.cmdDestDir)
        Me.fraDestination.Controls.Add(Me.txtArchiveFolder)
        Me.fraDestination.Controls.Add(Me.Label4)
        Me.fraDestination.Location = New System.Drawing.Point(6, 162)
        Me.fraDestination.Name = "fraDestination"
        Me.fraDestination.Size = New System.Drawing.Size(564, 120)
        Me.fraDestination.TabIndex = 1
        Me.fraDestination.Text = "Audio folder"
        'Label4
        Me.Label4.Location = New System.Drawing.Point(10, 22)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(90, 13)
        Me.Label4.Text = "&Folder:"
        'txtArchiveFolder
        Me.txtArchiveFolder.Location = New System.Drawing.Point(110, 19)
        Me.txtArchiveFolder.Name = "txtArchiveFolder"
        Me.txtArchiveFolder.Size = New System.Drawing.Size(360, 21)
        Me.txtArchiveFolder.TabIndex = 0
        'cmdDestDir
        Me.cmdDestDir.Location = New System.Drawing.Point(476, 18)
        Me.cmdDestDir.Name = "cmdDestDir"
        Me.cmdDestDir.Size = New System.Drawing.Size(75, 23)
        Me.cmdDestDir.TabIndex = 1
        Me.cmdDestDir.Text = "&Browse..."
        'lblInvalidLogDir
        Me.lblInvalidLogDir.ForeColor = System.Drawing.Color.Red
        Me.lblInvalidLogDir.Location = New System.Drawing.Point(110, 44)
        Me.lblInvalidLogDir.Name = "lblInvalidLogDir"
        Me.lblInvalidLogDir.Size = New System.Drawing.Size(360, 13)
        Me.lblInvalidLogDir.Text = "The folder is not valid."
        Me.lblInvalidLogDir.Visible = False
        'lblShareLogDir
        Me.lblShareLogDir.Location = New System.Drawing.Point(10, 66)
        Me.lblShareLogDir.Name = "lblShareLogDir"
        Me.lblShareLogDir.Size = New System.Drawing.Size(540, 13)
        Me.lblShareLogDir.Text = "Share the folder as:"
        'txtNetworkShare
        Me.txtNetworkShare.Location = New System.Drawing.Point(110, 84)
        Me.txtNetworkShare.MaxLength = 80
        Me.txtNetworkShare.Name = "txtNetworkShare"
        Me.txtNetworkShare.Size = New System.Drawing.Size(250, 21)
        Me.txtNetworkShare.TabIndex = 2
        Me.txtNetworkShare.TextMode = GaldeLio.USelectTextBox.TextModeEnum.Normal
        'cmdCreateShare
        Me.cmdCreateShare.Enabled = False
        Me.cmdCreateShare.Location = New System.Drawing.Point(366, 83)
        Me.cmdCreateShare.Name = "cmdCreateShare"
        Me.cmdCreateShare.Size = New System.Drawing.Size(100, 23)
        Me.cmdCreateShare.TabIndex = 3
        Me.cmdCreateShare.Text = "Create &Share"
        'TabPage3
        Me.TabPage3.Controls.Add(Me.GroupBox8)
        Me.TabPage3.Controls.Add(Me.fraArchivePeriods)
        Me.TabPage3.Controls.Add(Me.fraCreatePreviews)
        Me.TabPage3.Controls.Add(Me.GroupBox3)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage3.TabIndex = 1
        Me.TabPage3.Text = "Storage and Formats"
        'GroupBox3
        Me.GroupBox3.Controls.Add(Me.lblFormatKbps)
        Me.GroupBox3.Controls.Add(Me.Label11)
        Me.GroupBox3.Controls.Add(Me.lblFormatSampleSize)
        Me.GroupBox3.Controls.Add(Me.Label9)
        Me.GroupBox3.Controls.Add(Me.lblFormatChannels)
        Me.GroupBox3.Controls.Add(Me.Label6)
        Me.GroupBox3.Controls.Add(Me.lblFormatFreq)
        Me.GroupBox3.Controls.Add(Me.Label5)
        Me.GroupBox3.Controls.Add(Me.lblFormatFormat)
        Me.GroupBox3.Controls.Add(Me.Label2)
        Me.GroupBox3.Controls.Add(Me.cmdEditProduction)
        Me.GroupBox3.Controls.Add(Me.lblProductionFormat)
        Me.GroupBox3.Controls.Add(Me.Label15)
        Me.GroupBox3.Controls.Add(Me.pnlProductionFormatColour)
        Me.GroupBox3.Location = New System.Drawing.Point(6, 6)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(280, 150)
        Me.GroupBox3.TabIndex = 0
        Me.GroupBox3.Text = "Production"
        'pnlProductionFormatColour
        Me.pnlProductionFormatColour.BackColor = System.Drawing.Color.SteelBlue
        Me.pnlProductionFormatColour.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlProductionFormatColour.Location = New System.Drawing.Point(10, 20)
        Me.pnlProductionFormatColour.Name = "pnlProductionFormatColour"
        Me.pnlProductionFormatColour.Size = New System.Drawing.Size(12, 12)
        'Label15
        Me.Label15.Location = New System.Drawing.Point(28, 20)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(160, 13)
        Me.Label15.Text = "Recorded as:"
        'lblProductionFormat
        Me.lblProductionFormat.Location = New System.Drawing.Point(10, 40)
        Me.lblProductionFormat.Name = "lblProductionFormat"
        Me.lblProductionFormat.Size = New System.Drawing.Size(180, 13)
        Me.lblProductionFormat.Text = ""
        'cmdEditProduction
        Me.cmdEditProduction.Location = New System.Drawing.Point(196, 35)
        Me.cmdEditProduction.Name = "cmdEditProduction"
        Me.cmdEditProduction.Size = New System.Drawing.Size(75, 23)
        Me.cmdEditProduction.TabIndex = 0
        Me.cmdEditProduction.Text = "&Edit..."
        'Label2
        Me.Label2.Location = New System.Drawing.Point(10, 62)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(80, 13)
        Me.Label2.Text = "Format:"
        'lblFormatFormat
        Me.lblFormatFormat.Location = New System.Drawing.Point(100, 62)
        Me.lblFormatFormat.Name = "lblFormatFormat"
        Me.lblFormatFormat.Size = New System.Drawing.Size(170, 13)
        Me.lblFormatFormat.Text = ""
        'Label5
        Me.Label5.Location = New System.Drawing.Point(10, 78)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(80, 13)
        Me.Label5.Text = "Frequency:"
        'lblFormatFreq
        Me.lblFormatFreq.Location = New System.Drawing.Point(100, 78)
        Me.lblFormatFreq.Name = "lblFormatFreq"
        Me.lblFormatFreq.Size = New System.Drawing.Size(170, 13)
        Me.lblFormatFreq.Text = ""
        'Label6
        Me.Label6.Location = New System.Drawing.Point(10, 94)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(80, 13)
        Me.Label6.Text = "Channels:"
        'lblFormatChannels
        Me.lblFormatChannels.Location = New System.Drawing.Point(100, 94)
        Me.lblFormatChannels.Name = "lblFormatChannels"
        Me.lblFormatChannels.Size = New System.Drawing.Size(170, 13)
        Me.lblFormatChannels.Text = ""
        'Label9
        Me.Label9.Location = New System.Drawing.Point(10, 110)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(80, 13)
        Me.Label9.Text = "Sample size:"
        'lblFormatSampleSize
        Me.lblFormatSampleSize.Location = New System.Drawing.Point(100, 110)
        Me.lblFormatSampleSize.Name = "lblFormatSampleSize"
        Me.lblFormatSampleSize.Size = New System.Drawing.Size(170, 13)
        Me.lblFormatSampleSize.Text = ""
        'Label11
        Me.Label11.Location = New System.Drawing.Point(10, 126)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(80, 13)
        Me.Label11.Text = "Bit rate:"
        'lblFormatKbps
        Me.lblFormatKbps.Location = New System.Drawing.Point(100, 126)
        Me.lblFormatKbps.Name = "lblFormatKbps"
        Me.lblFormatKbps.Size = New System.Drawing.Size(170, 13)
        Me.lblFormatKbps.Text = ""
        'fraCreatePreviews
        Me.fraCreatePreviews.Controls.Add(Me.cmdEditPreviewFormat)
        Me.fraCreatePreviews.Controls.Add(Me.lblPreviewFormat)
        Me.fraCreatePreviews.Controls.Add(Me.pnlPreviewFormatColour)
        Me.fraCreatePreviews.Controls.Add(Me.chkCreatePreviews)
        Me.fraCreatePreviews.Location = New System.Drawing.Point(6, 162)
        Me.fraCreatePreviews.Name = "fraCreatePreviews"
        Me.fraCreatePreviews.Size = New System.Drawing.Size(280, 100)
        Me.fraCreatePreviews.TabIndex = 1
        Me.fraCreatePreviews.Text = "Previews"
        'chkCreatePreviews
        Me.chkCreatePreviews.Location = New System.Drawing.Point(10, 18)
        Me.chkCreatePreviews.Name = "chkCreatePreviews"
        Me.chkCreatePreviews.Size = New System.Drawing.Size(260, 30)
        Me.chkCreatePreviews.TabIndex = 0
        Me.chkCreatePreviews.Text = "Create preview audio files"
        'pnlPreviewFormatColour
        Me.pnlPreviewFormatColour.BackColor = System.Drawing.Color.MediumPurple
        Me.pnlPreviewFormatColour.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlPreviewFormatColour.Location = New System.Drawing.Point(10, 58)
        Me.pnlPreviewFormatColour.Name = "pnlPreviewFormatColour"
        Me.pnlPreviewFormatColour.Size = New System.Drawing.Size(12, 12)
        'lblPreviewFormat
        Me.lblPreviewFormat.Location = New System.Drawing.Point(28, 58)
        Me.lblPreviewFormat.Name = "lblPreviewFormat"
        Me.lblPreviewFormat.Size = New System.Drawing.Size(164, 13)
        Me.lblPreviewFormat.Text = ""
        'cmdEditPreviewFormat
        Me.cmdEditPreviewFormat.Location = New System.Drawing.Point(196, 53)
        Me.cmdEditPreviewFormat.Name = "cmdEditPreviewFormat"
        Me.cmdEditPreviewFormat.Size = New System.Drawing.Size(75, 23)
        Me.cmdEditPreviewFormat.TabIndex = 1
        Me.cmdEditPreviewFormat.Text = "E&dit..."
        'fraArchivePeriods
        Me.fraArchivePeriods.Controls.Add(Me.GroupBox9)
        Me.fraArchivePeriods.Controls.Add(Me.GroupBox5)
        Me.fraArchivePeriods.Controls.Add(Me.GroupBox4)
        Me.fraArchivePeriods.Location = New System.Drawing.Point(292, 6)
        Me.fraArchivePeriods.Name = "fraArchivePeriods"
        Me.fraArchivePeriods.Size = New System.Drawing.Size(278, 256)
        Me.fraArchivePeriods.TabIndex = 2
        Me.fraArchivePeriods.Text = "Ageing"
        'GroupBox4
        Me.GroupBox4.Controls.Add(Me.lblStandardHours)
        Me.GroupBox4.Controls.Add(Me.txtStandardHours)
        Me.GroupBox4.Controls.Add(Me.lblStandardDays)
        Me.GroupBox4.Controls.Add(Me.txtStandardDays)
        Me.GroupBox4.Controls.Add(Me.lblConvertStandard)
        Me.GroupBox4.Controls.Add(Me.cmdEditStandard)
        Me.GroupBox4.Controls.Add(Me.lblStandardFormat)
        Me.GroupBox4.Controls.Add(Me.pnlStandardFormatColour)
        Me.GroupBox4.Controls.Add(Me.chkStandardFormat)
        Me.GroupBox4.Location = New System.Drawing.Point(6, 16)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(266, 90)
        Me.GroupBox4.TabIndex = 0
        Me.GroupBox4.Text = "Standard"
        'chkStandardFormat
        Me.chkStandardFormat.Location = New System.Drawing.Point(8, 18)
        Me.chkStandardFormat.Name = "chkStandardFormat"
        Me.chkStandardFormat.Size = New System.Drawing.Size(250, 17)
        Me.chkStandardFormat.TabIndex = 0
        Me.chkStandardFormat.Text = "S&tandardise to:"
        'pnlStandardFormatColour
        Me.pnlStandardFormatColour.BackColor = System.Drawing.Color.SeaGreen
        Me.pnlStandardFormatColour.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlStandardFormatColour.Location = New System.Drawing.Point(8, 41)
        Me.pnlStandardFormatColour.Name = "pnlStandardFormatColour"
        Me.pnlStandardFormatColour.Size = New System.Drawing.Size(12, 12)
        'lblStandardFormat
        Me.lblStandardFormat.Location = New System.Drawing.Point(24, 41)
        Me.lblStandardFormat.Name = "lblStandardFormat"
        Me.lblStandardFormat.Size = New System.Drawing.Size(170, 13)
        Me.lblStandardFormat.Text = ""
        'cmdEditStandard
        Me.cmdEditStandard.Location = New System.Drawing.Point(198, 36)
        Me.cmdEditStandard.Name = "cmdEditStandard"
        Me.cmdEditStandard.Size = New System.Drawing.Size(60, 23)
        Me.cmdEditStandard.TabIndex = 1
        Me.cmdEditStandard.Text = "Edit..."
        'lblConvertStandard
        Me.lblConvertStandard.Location = New System.Drawing.Point(8, 66)
        Me.lblConvertStandard.Name = "lblConvertStandard"
        Me.lblConvertStandard.Size = New System.Drawing.Size(34, 13)
        Me.lblConvertStandard.Text = "after"
        'txtStandardDays
        Me.txtStandardDays.Location = New System.Drawing.Point(44, 63)
        Me.txtStandardDays.Name = "txtStandardDays"
        Me.txtStandardDays.Size = New System.Drawing.Size(36, 21)
        Me.txtStandardDays.TabIndex = 2
        Me.txtStandardDays.TextMode = GaldeLio.USelectTextBox.TextModeEnum.Numbers
        'lblStandardDays
        Me.lblStandardDays.Location = New System.Drawing.Point(82, 66)
        Me.lblStandardDays.Name = "lblStandardDays"
        Me.lblStandardDays.Size = New System.Drawing.Size(30, 13)
        Me.lblStandardDays.Text = "days"
        'txtStandardHours
        Me.txtStandardHours.Location = New System.Drawing.Point(116, 63)
        Me.txtStandardHours.Name = "txtStandardHours"
        Me.txtStandardHours.Size = New System.Drawing.Size(36, 21)
        Me.txtStandardHours.TabIndex = 3
        Me.txtStandardHours.TextMode = GaldeLio.USelectTextBox.TextModeEnum.Numbers
        'lblStandardHours
        Me.lblStandardHours.Location = New System.Drawing.Point(154, 66)
        Me.lblStandardHours.Name = "lblStandardHours"
        Me.lblStandardHours.Size = New System.Drawing.Size(34, 13)
        Me.lblStandardHours.Text = "hours"
        'GroupBox5
        Me.GroupBox5.Controls.Add(Me.lblArchiveHours)
        Me.GroupBox5.Controls.Add(Me.txtArchiveHours)
        Me.GroupBox5.Controls.Add(Me.lblArchiveDays)
        Me.GroupBox5.Controls.Add(Me.txtArchiveDays)
        Me.GroupBox5.Controls.Add(Me.lblConvertArchive)
        Me.GroupBox5.Controls.Add(Me.cmdEditArchive)
        Me.GroupBox5.Controls.Add(Me.lblArchiveFormat)
        Me.GroupBox5.Controls.Add(Me.pnlArchiveFormatColour)
        Me.GroupBox5.Controls.Add(Me.chkArchiveFormat)
        Me.GroupBox5.Location = New System.Drawing.Point(6, 108)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(266, 90)
        Me.GroupBox5.TabIndex = 1
        Me.GroupBox5.Text = "Archive"
        'chkArchiveFormat
        Me.chkArchiveFormat.Location = New System.Drawing.Point(8, 18)
        Me.chkArchiveFormat.Name = "chkArchiveFormat"
        Me.chkArchiveFormat.Size = New System.Drawing.Size(250, 17)
        Me.chkArchiveFormat.TabIndex = 0
        Me.chkArchiveFormat.Text = "A&rchive to:"
        'pnlArchiveFormatColour
        Me.pnlArchiveFormatColour.BackColor = System.Drawing.Color.DarkOrange
        Me.pnlArchiveFormatColour.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlArchiveFormatColour.Location = New System.Drawing.Point(8, 41)
        Me.pnlArchiveFormatColour.Name = "pnlArchiveFormatColour"
        Me.pnlArchiveFormatColour.Size = New System.Drawing.Size(12, 12)
        'lblArchiveFormat
        Me.lblArchiveFormat.Location = New System.Drawing.Point(24, 41)
        Me.lblArchiveFormat.Name = "lblArchiveFormat"
        Me.lblArchiveFormat.Size = New System.Drawing.Size(170, 13)
        Me.lblArchiveFormat.Text = ""
        'cmdEditArchive
        Me.cmdEditArchive.Location = New System.Drawing.Point(198, 36)
        Me.cmdEditArchive.Name = "cmdEditArchive"
        Me.cmdEditArchive.Size = New System.Drawing.Size(60, 23)
        Me.cmdEditArchive.TabIndex = 1
        Me.cmdEditArchive.Text = "Edit..."
        'lblConvertArchive
        Me.lblConvertArchive.Location = New System.Drawing.Point(8, 66)
        Me.lblConvertArchive.Name = "lblConvertArchive"
        Me.lblConvertArchive.Size = New System.Drawing.Size(34, 13)
        Me.lblConvertArchive.Text = "after"
        'txtArchiveDays
        Me.txtArchiveDays.Location = New System.Drawing.Point(44, 63)
        Me.txtArchiveDays.Name = "txtArchiveDays"
        Me.txtArchiveDays.Size = New System.Drawing.Size(36, 21)
        Me.txtArchiveDays.TabIndex = 2
        Me.txtArchiveDays.TextMode = GaldeLio.USelectTextBox.TextModeEnum.Numbers
        'lblArchiveDays
        Me.lblArchiveDays.Location = New System.Drawing.Point(82, 66)
        Me.lblArchiveDays.Name = "lblArchiveDays"
        Me.lblArchiveDays.Size = New System.Drawing.Size(30, 13)
        Me.lblArchiveDays.Text = "days"
        'txtArchiveHours
        Me.txtArchiveHours.Location = New System.Drawing.Point(116, 63)
        Me.txtArchiveHours.Name = "txtArchiveHours"
        Me.txtArchiveHours.Size = New System.Drawing.Size(36, 21)
        Me.txtArchiveHours.TabIndex = 3
        Me.txtArchiveHours.TextMode = GaldeLio.USelectTextBox.TextModeEnum.Numbers
        'lblArchiveHours
        Me.lblArchiveHours.Location = New System.Drawing.Point(154, 66)
        Me.lblArchiveHours.Name = "lblArchiveHours"
        Me.lblArchiveHours.Size = New System.Drawing.Size(34, 13)
        Me.lblArchiveHours.Text = "hours"
        'GroupBox9
        Me.GroupBox9.Controls.Add(Me.lblDeleteHours)
        Me.GroupBox9.Controls.Add(Me.txtDeleteHours)
        Me.GroupBox9.Controls.Add(Me.lblDeleteDays)
        Me.GroupBox9.Controls.Add(Me.txtDeleteDays)
        Me.GroupBox9.Controls.Add(Me.lblDelete)
        Me.GroupBox9.Controls.Add(Me.chkDeleteAudio)
        Me.GroupBox9.Location = New System.Drawing.Point(6, 200)
        Me.GroupBox9.Name = "GroupBox9"
        Me.GroupBox9.Size = New System.Drawing.Size(266, 50)
        Me.GroupBox9.TabIndex = 2
        Me.GroupBox9.Text = "Delete"
        'chkDeleteAudio
        Me.chkDeleteAudio.Location = New System.Drawing.Point(8, 20)
        Me.chkDeleteAudio.Name = "chkDeleteAudio"
        Me.chkDeleteAudio.Size = New System.Drawing.Size(60, 17)
        Me.chkDeleteAudio.TabIndex = 0
        Me.chkDeleteAudio.Text = "De&lete"
        'lblDelete
        Me.lblDelete.Location = New System.Drawing.Point(70, 22)
        Me.lblDelete.Name = "lblDelete"
        Me.lblDelete.Size = New System.Drawing.Size(30, 13)
        Me.lblDelete.Text = "after"
        'txtDeleteDays
        Me.txtDeleteDays.Location = New System.Drawing.Point(104, 19)
        Me.txtDeleteDays.Name = "txtDeleteDays"
        Me.txtDeleteDays.Size = New System.Drawing.Size(36, 21)
        Me.txtDeleteDays.TabIndex = 1
        Me.txtDeleteDays.TextMode = GaldeLio.USelectTextBox.TextModeEnum.Numbers
        'lblDeleteDays
        Me.lblDeleteDays.Location = New System.Drawing.Point(142, 22)
        Me.lblDeleteDays.Name = "lblDeleteDays"
        Me.lblDeleteDays.Size = New System.Drawing.Size(30, 13)
        Me.lblDeleteDays.Text = "days"
        'txtDeleteHours
        Me.txtDeleteHours.Location = New System.Drawing.Point(176, 19)
        Me.txtDeleteHours.Name = "txtDeleteHours"
        Me.txtDeleteHours.Size = New System.Drawing.Size(36, 21)
        Me.txtDeleteHours.TabIndex = 2
        Me.txtDeleteHours.TextMode = GaldeLio.USelectTextBox.TextModeEnum.Numbers
        'lblDeleteHours
        Me.lblDeleteHours.Location = New System.Drawing.Point(214, 22)
        Me.lblDeleteHours.Name = "lblDeleteHours"
        Me.lblDeleteHours.Size = New System.Drawing.Size(34, 13)
        Me.lblDeleteHours.Text = "hours"
        'GroupBox8
        Me.GroupBox8.Controls.Add(Me.lblSummaryTotals)
        Me.GroupBox8.Controls.Add(Me.Label21)
        Me.GroupBox8.Controls.Add(Me.lblTotalDiskTime)
        Me.GroupBox8.Controls.Add(Me.pnlDiskSpaceTime)
        Me.GroupBox8.Controls.Add(Me.lblTime)
        Me.GroupBox8.Controls.Add(Me.lblTotalDiskSize)
        Me.GroupBox8.Controls.Add(Me.pnlDiskSpaceSize)
        Me.GroupBox8.Controls.Add(Me.lblSize)
        Me.GroupBox8.Controls.Add(Me.lblDiskSpace)
        Me.GroupBox8.Location = New System.Drawing.Point(6, 268)
        Me.GroupBox8.Name = "GroupBox8"
        Me.GroupBox8.Size = New System.Drawing.Size(564, 126)
        Me.GroupBox8.TabIndex = 3
        Me.GroupBox8.Text = "Disk space"
        'lblDiskSpace
        Me.lblDiskSpace.Location = New System.Drawing.Point(10, 18)
        Me.lblDiskSpace.Name = "lblDiskSpace"
        Me.lblDiskSpace.Size = New System.Drawing.Size(540, 13)
        Me.lblDiskSpace.Text = "The space and time the audio of this Log takes at most:"
        'lblSize
        Me.lblSize.Location = New System.Drawing.Point(10, 40)
        Me.lblSize.Name = "lblSize"
        Me.lblSize.Size = New System.Drawing.Size(40, 13)
        Me.lblSize.Text = "Size:"
        'pnlDiskSpaceSize
        Me.pnlDiskSpaceSize.BackColor = System.Drawing.Color.White
        Me.pnlDiskSpaceSize.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlDiskSpaceSize.Location = New System.Drawing.Point(60, 36)
        Me.pnlDiskSpaceSize.Name = "pnlDiskSpaceSize"
        Me.pnlDiskSpaceSize.Size = New System.Drawing.Size(380, 20)
        'lblTotalDiskSize
        Me.lblTotalDiskSize.Location = New System.Drawing.Point(446, 40)
        Me.lblTotalDiskSize.Name = "lblTotalDiskSize"
        Me.lblTotalDiskSize.Size = New System.Drawing.Size(110, 13)
        Me.lblTotalDiskSize.Text = ""
        'lblTime
        Me.lblTime.Location = New System.Drawing.Point(10, 66)
        Me.lblTime.Name = "lblTime"
        Me.lblTime.Size = New System.Drawing.Size(40, 13)
        Me.lblTime.Text = "Time:"
        'pnlDiskSpaceTime
        Me.pnlDiskSpaceTime.BackColor = System.Drawing.Color.White
        Me.pnlDiskSpaceTime.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlDiskSpaceTime.Location = New System.Drawing.Point(60, 62)
        Me.pnlDiskSpaceTime.Name = "pnlDiskSpaceTime"
        Me.pnlDiskSpaceTime.Size = New System.Drawing.Size(380, 20)
        'lblTotalDiskTime
        Me.lblTotalDiskTime.Location = New System.Drawing.Point(446, 66)
        Me.lblTotalDiskTime.Name = "lblTotalDiskTime"
        Me.lblTotalDiskTime.Size = New System.Drawing.Size(110, 13)
        Me.lblTotalDiskTime.Text = ""
        'Label21
        Me.Label21.Location = New System.Drawing.Point(10, 92)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(44, 13)
        Me.Label21.Text = "Totals:"
        'lblSummaryTotals
        Me.lblSummaryTotals.Location = New System.Drawing.Point(60, 92)
        Me.lblSummaryTotals.Name = "lblSummaryTotals"
        Me.lblSummaryTotals.Size = New System.Drawing.Size(490, 28)
        Me.lblSummaryTotals.Text = ""
        'pageAudio
        Me.pageAudio.Controls.Add(Me.fraMetadata)
        Me.pageAudio.Controls.Add(Me.fraSourceURL)
        Me.pageAudio.Controls.Add(Me.fraSourceDevice)
        Me.pageAudio.Controls.Add(Me.fraAudioSource)
        Me.pageAudio.Name = "pageAudio"
        Me.pageAudio.Padding = New System.Windows.Forms.Padding(3)
        Me.pageAudio.TabIndex = 2
        Me.pageAudio.Text = "Audio Source"
        'fraAudioSource
        Me.fraAudioSource.Controls.Add(Me.lblCannotChangeSourceType)
        Me.fraAudioSource.Controls.Add(Me.optNetStream)
        Me.fraAudioSource.Controls.Add(Me.optSoundcard)
        Me.fraAudioSource.Controls.Add(Me.Label1)
        Me.fraAudioSource.Controls.Add(Me.PictureBox3)
        Me.fraAudioSource.Location = New System.Drawing.Point(6, 6)
        Me.fraAudioSource.Name = "fraAudioSource"
        Me.fraAudioSource.Size = New System.Drawing.Size(564, 80)
        Me.fraAudioSource.TabIndex = 0
        Me.fraAudioSource.Text = "Source"
        'PictureBox3
        Me.PictureBox3.Image = CType(resources.GetObject("PictureBox3.Image"), System.Drawing.Image)
        Me.PictureBox3.Location = New System.Drawing.Point(10, 20)
        Me.PictureBox3.Name = "PictureBox3"
        Me.PictureBox3.Size = New System.Drawing.Size(32, 32)
        Me.PictureBox3.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        'Label1
        Me.Label1.Location = New System.Drawing.Point(50, 20)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(90, 13)
        Me.Label1.Text = "Record from:"
        'optSoundcard
        Me.optSoundcard.Location = New System.Drawing.Point(150, 18)
        Me.optSoundcard.Name = "optSoundcard"
        Me.optSoundcard.Size = New System.Drawing.Size(120, 17)
        Me.optSoundcard.TabIndex = 0
        Me.optSoundcard.Text = "&Sound card"
        'optNetStream
        Me.optNetStream.Location = New System.Drawing.Point(280, 18)
        Me.optNetStream.Name = "optNetStream"
        Me.optNetStream.Size = New System.Drawing.Size(140, 17)
        Me.optNetStream.TabIndex = 1
        Me.optNetStream.Text = "&Internet stream"
        'lblCannotChangeSourceType
        Me.lblCannotChangeSourceType.Location = New System.Drawing.Point(50, 44)
        Me.lblCannotChangeSourceType.Name = "lblCannotChangeSourceType"
        Me.lblCannotChangeSourceType.Size = New System.Drawing.Size(500, 26)
        Me.lblCannotChangeSourceType.Text = "The licence allows no more LOGTYPE Logs, so the source type cannot be changed."
        Me.lblCannotChangeSourceType.Visible = False
        'fraSourceDevice
        Me.fraSourceDevice.Controls.Add(Me.cboRecordChannels)
        Me.fraSourceDevice.Controls.Add(Me.cboSourceDevice)
        Me.fraSourceDevice.Controls.Add(Me.Label7)
        Me.fraSourceDevice.Location = New System.Drawing.Point(6, 92)
        Me.fraSourceDevice.Name = "fraSourceDevice"
        Me.fraSourceDevice.Size = New System.Drawing.Size(564, 60)
        Me.fraSourceDevice.TabIndex = 1
        Me.fraSourceDevice.Text = "Sound card"
        'Label7
        Me.Label7.Location = New System.Drawing.Point(10, 25)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(90, 13)
        Me.Label7.Text = "&Device:"
        'cboSourceDevice
        Me.cboSourceDevice.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboSourceDevice.Location = New System.Drawing.Point(110, 21)
        Me.cboSourceDevice.Name = "cboSourceDevice"
        Me.cboSourceDevice.Size = New System.Drawing.Size(300, 21)
        Me.cboSourceDevice.TabIndex = 0
        'cboRecordChannels
        Me.cboRecordChannels.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboRecordChannels.Items.AddRange(New Object() {"Left only", "Right only", "Both"})
        Me.cboRecordChannels.Location = New System.Drawing.Point(416, 21)
        Me.cboRecordChannels.Name = "cboRecordChannels"
        Me.cboRecordChannels.Size = New System.Drawing.Size(136, 21)
        Me.cboRecordChannels.TabIndex = 1
        'fraSourceURL
        Me.fraSourceURL.Controls.Add(Me.cmdTest)
        Me.fraSourceURL.Controls.Add(Me.txtURL)
        Me.fraSourceURL.Controls.Add(Me.Label3)
        Me.fraSourceURL.Controls.Add(Me.PictureBox4)
        Me.fraSourceURL.Location = New System.Drawing.Point(6, 92)
        Me.fraSourceURL.Name = "fraSourceURL"
        Me.fraSourceURL.Size = New System.Drawing.Size(564, 60)
        Me.fraSourceURL.TabIndex = 2
        Me.fraSourceURL.Text = "Internet stream"
        'PictureBox4
        Me.PictureBox4.Image = CType(resources.GetObject("PictureBox4.Image"), System.Drawing.Image)
        Me.PictureBox4.Location = New System.Drawing.Point(10, 20)
        Me.PictureBox4.Name = "PictureBox4"
        Me.PictureBox4.Size = New System.Drawing.Size(24, 24)
        Me.PictureBox4.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        'Label3
        Me.Label3.Location = New System.Drawing.Point(40, 25)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(60, 13)
        Me.Label3.Text = "&URL:"
        'txtURL
        Me.txtURL.Location = New System.Drawing.Point(110, 21)
        Me.txtURL.Name = "txtURL"
        Me.txtURL.Size = New System.Drawing.Size(360, 21)
        Me.txtURL.TabIndex = 0
        Me.txtURL.TextMode = GaldeLio.USelectTextBox.TextModeEnum.Normal
        'cmdTest
        Me.cmdTest.Enabled = False
        Me.cmdTest.Location = New System.Drawing.Point(476, 20)
        Me.cmdTest.Name = "cmdTest"
        Me.cmdTest.Size = New System.Drawing.Size(75, 23)
        Me.cmdTest.TabIndex = 1
        Me.cmdTest.Text = "&Test"
        'fraMetadata
        Me.fraMetadata.Controls.Add(Me.chkOnlyLogMetadataOnChange)
        Me.fraMetadata.Controls.Add(Me.lstMetadataFields)
        Me.fraMetadata.Controls.Add(Me.lblMetadataItems)
        Me.fraMetadata.Controls.Add(Me.cmdNetMetadataQuery)
        Me.fraMetadata.Controls.Add(Me.txtMetadataFormat)
        Me.fraMetadata.Controls.Add(Me.lblMetadataFormat)
        Me.fraMetadata.Controls.Add(Me.chkMetadata)
        Me.fraMetadata.Location = New System.Drawing.Point(6, 158)
        Me.fraMetadata.Name = "fraMetadata"
        Me.fraMetadata.Size = New System.Drawing.Size(564, 234)
        Me.fraMetadata.TabIndex = 3
        Me.fraMetadata.Text = "Metadata"
        'chkMetadata
        Me.chkMetadata.Location = New System.Drawing.Point(10, 20)
        Me.chkMetadata.Name = "chkMetadata"
        Me.chkMetadata.Size = New System.Drawing.Size(300, 17)
        Me.chkMetadata.TabIndex = 0
        Me.chkMetadata.Text = "&Capture the stream's metadata"
        'lblMetadataFormat
        Me.lblMetadataFormat.Location = New System.Drawing.Point(10, 46)
        Me.lblMetadataFormat.Name = "lblMetadataFormat"
        Me.lblMetadataFormat.Size = New System.Drawing.Size(90, 13)
        Me.lblMetadataFormat.Text = "F&ormat:"
        'txtMetadataFormat
        Me.txtMetadataFormat.Location = New System.Drawing.Point(110, 43)
        Me.txtMetadataFormat.Name = "txtMetadataFormat"
        Me.txtMetadataFormat.Size = New System.Drawing.Size(360, 21)
        Me.txtMetadataFormat.TabIndex = 1
        'cmdNetMetadataQuery
        Me.cmdNetMetadataQuery.Enabled = False
        Me.cmdNetMetadataQuery.Location = New System.Drawing.Point(476, 42)
        Me.cmdNetMetadataQuery.Name = "cmdNetMetadataQuery"
        Me.cmdNetMetadataQuery.Size = New System.Drawing.Size(75, 23)
        Me.cmdNetMetadataQuery.TabIndex = 2
        Me.cmdNetMetadataQuery.Text = "&Query"
        'lblMetadataItems
        Me.lblMetadataItems.Location = New System.Drawing.Point(10, 72)
        Me.lblMetadataItems.Name = "lblMetadataItems"
        Me.lblMetadataItems.Size = New System.Drawing.Size(90, 13)
        Me.lblMetadataItems.Text = "Fields:"
        'lstMetadataFields
        Me.lstMetadataFields.ContextMenuStrip = Me.cmsMetadata
        Me.lstMetadataFields.Location = New System.Drawing.Point(110, 72)
        Me.lstMetadataFields.Name = "lstMetadataFields"
        Me.lstMetadataFields.Size = New System.Drawing.Size(200, 108)
        Me.lstMetadataFields.TabIndex = 3
        'chkOnlyLogMetadataOnChange
        Me.chkOnlyLogMetadataOnChange.Location = New System.Drawing.Point(110, 190)
        Me.chkOnlyLogMetadataOnChange.Name = "chkOnlyLogMetadataOnChange"
        Me.chkOnlyLogMetadataOnChange.Size = New System.Drawing.Size(360, 17)
        Me.chkOnlyLogMetadataOnChange.TabIndex = 4
        Me.chkOnlyLogMetadataOnChange.Text = "Only log the metadata when it c&hanges"
        'tabPageHardware
        Me.tabPageHardware.Controls.Add(Me.fraHardware)
        Me.tabPageHardware.Name = "tabPageHardware"
        Me.tabPageHardware.Padding = New System.Windows.Forms.Padding(3)
        Me.tabPageHardware.TabIndex = 3
        Me.tabPageHardware.Text = "Hardware"
        'fraHardware
        Me.fraHardware.Controls.Add(Me.fraNoHardware)
        Me.fraHardware.Controls.Add(Me.cmdCancelHWCheck)
        Me.fraHardware.Controls.Add(Me.lblQueryingServer)
        Me.fraHardware.Controls.Add(Me.cmdDeviceStatus)
        Me.fraHardware.Controls.Add(Me.cmdHwLineMoveDown)
        Me.fraHardware.Controls.Add(Me.cmdHwLineMoveUp)
        Me.fraHardware.Controls.Add(Me.cmdRemoveHardwareLine)
        Me.fraHardware.Controls.Add(Me.cmdEditHardwareLine)
        Me.fraHardware.Controls.Add(Me.cmdAddHardwareLine)
        Me.fraHardware.Controls.Add(Me.lvwHardware)
        Me.fraHardware.Controls.Add(Me.lblConfigureHW)
        Me.fraHardware.Location = New System.Drawing.Point(6, 6)
        Me.fraHardware.Name = "fraHardware"
        Me.fraHardware.Size = New System.Drawing.Size(564, 392)
        Me.fraHardware.TabIndex = 0
        Me.fraHardware.Text = "Hardware lines"
        'lblConfigureHW
        Me.lblConfigureHW.Location = New System.Drawing.Point(10, 18)
        Me.lblConfigureHW.Name = "lblConfigureHW"
        Me.lblConfigureHW.Size = New System.Drawing.Size(540, 13)
        Me.lblConfigureHW.Text = "The hardware lines this Log captures and shows:"
        'lvwHardware
        Me.lvwHardware.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colServer, Me.colDevice, Me.colLine, Me.colRemoteName, Me.colLocalName, Me.colCapture, Me.colDisplay, Me.colStatus})
        Me.lvwHardware.FullRowSelect = True
        Me.lvwHardware.HideSelection = False
        Me.lvwHardware.Location = New System.Drawing.Point(10, 36)
        Me.lvwHardware.MultiSelect = False
        Me.lvwHardware.Name = "lvwHardware"
        Me.lvwHardware.SmallImageList = Me.imgHardware
        Me.lvwHardware.Size = New System.Drawing.Size(460, 300)
        Me.lvwHardware.TabIndex = 0
        Me.lvwHardware.View = System.Windows.Forms.View.Details
        'colServer
        Me.colServer.Text = "Server"
        Me.colServer.Width = 80
        'colDevice
        Me.colDevice.Text = "Device"
        Me.colDevice.Width = 70
        'colLine
        Me.colLine.Text = "Line"
        Me.colLine.Width = 36
        'colRemoteName
        Me.colRemoteName.Text = "Remote name"
        Me.colRemoteName.Width = 70
        'colLocalName
        Me.colLocalName.Text = "Local name"
        Me.colLocalName.Width = 70
        'colCapture
        Me.colCapture.Text = "Capture"
        Me.colCapture.Width = 50
        'colDisplay
        Me.colDisplay.Text = "Display"
        Me.colDisplay.Width = 50
        'colStatus
        Me.colStatus.Text = "Status"
        Me.colStatus.Width = 80
        'cmdAddHardwareLine
        Me.cmdAddHardwareLine.Location = New System.Drawing.Point(476, 36)
        Me.cmdAddHardwareLine.Name = "cmdAddHardwareLine"
        Me.cmdAddHardwareLine.Size = New System.Drawing.Size(75, 23)
        Me.cmdAddHardwareLine.TabIndex = 1
        Me.cmdAddHardwareLine.Text = "&Add..."
        'cmdEditHardwareLine
        Me.cmdEditHardwareLine.Enabled = False
        Me.cmdEditHardwareLine.Location = New System.Drawing.Point(476, 64)
        Me.cmdEditHardwareLine.Name = "cmdEditHardwareLine"
        Me.cmdEditHardwareLine.Size = New System.Drawing.Size(75, 23)
        Me.cmdEditHardwareLine.TabIndex = 2
        Me.cmdEditHardwareLine.Text = "&Edit..."
        'cmdRemoveHardwareLine
        Me.cmdRemoveHardwareLine.Enabled = False
        Me.cmdRemoveHardwareLine.Location = New System.Drawing.Point(476, 92)
        Me.cmdRemoveHardwareLine.Name = "cmdRemoveHardwareLine"
        Me.cmdRemoveHardwareLine.Size = New System.Drawing.Size(75, 23)
        Me.cmdRemoveHardwareLine.TabIndex = 3
        Me.cmdRemoveHardwareLine.Text = "&Remove"
        'cmdHwLineMoveUp
        Me.cmdHwLineMoveUp.Enabled = False
        Me.cmdHwLineMoveUp.Location = New System.Drawing.Point(476, 120)
        Me.cmdHwLineMoveUp.Name = "cmdHwLineMoveUp"
        Me.cmdHwLineMoveUp.Size = New System.Drawing.Size(75, 23)
        Me.cmdHwLineMoveUp.TabIndex = 4
        Me.cmdHwLineMoveUp.Text = "Move &Up"
        'cmdHwLineMoveDown
        Me.cmdHwLineMoveDown.Enabled = False
        Me.cmdHwLineMoveDown.Location = New System.Drawing.Point(476, 148)
        Me.cmdHwLineMoveDown.Name = "cmdHwLineMoveDown"
        Me.cmdHwLineMoveDown.Size = New System.Drawing.Size(75, 23)
        Me.cmdHwLineMoveDown.TabIndex = 5
        Me.cmdHwLineMoveDown.Text = "Move &Down"
        'cmdDeviceStatus
        Me.cmdDeviceStatus.Location = New System.Drawing.Point(476, 180)
        Me.cmdDeviceStatus.Name = "cmdDeviceStatus"
        Me.cmdDeviceStatus.Size = New System.Drawing.Size(75, 23)
        Me.cmdDeviceStatus.TabIndex = 6
        Me.cmdDeviceStatus.Text = "&Status"
        Me.cmdDeviceStatus.Visible = False
        'lblQueryingServer
        Me.lblQueryingServer.Location = New System.Drawing.Point(10, 346)
        Me.lblQueryingServer.Name = "lblQueryingServer"
        Me.lblQueryingServer.Size = New System.Drawing.Size(360, 13)
        Me.lblQueryingServer.Text = "Querying the hardware servers..."
        Me.lblQueryingServer.Visible = False
        'cmdCancelHWCheck
        Me.cmdCancelHWCheck.Location = New System.Drawing.Point(476, 341)
        Me.cmdCancelHWCheck.Name = "cmdCancelHWCheck"
        Me.cmdCancelHWCheck.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancelHWCheck.TabIndex = 7
        Me.cmdCancelHWCheck.Text = "Cancel"
        Me.cmdCancelHWCheck.Visible = False
        'fraNoHardware
        Me.fraNoHardware.Controls.Add(Me.lblNoHardware)
        Me.fraNoHardware.Location = New System.Drawing.Point(10, 36)
        Me.fraNoHardware.Name = "fraNoHardware"
        Me.fraNoHardware.Size = New System.Drawing.Size(460, 300)
        Me.fraNoHardware.TabIndex = 8
        Me.fraNoHardware.Text = ""
        Me.fraNoHardware.Visible = False
        'lblNoHardware
        Me.lblNoHardware.Location = New System.Drawing.Point(10, 140)
        Me.lblNoHardware.Name = "lblNoHardware"
        Me.lblNoHardware.Size = New System.Drawing.Size(440, 13)
        Me.lblNoHardware.Text = ""
        Me.lblNoHardware.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        'tabPageSilence
        Me.tabPageSilence.Controls.Add(Me.fraSilence)
        Me.tabPageSilence.Name = "tabPageSilence"
        Me.tabPageSilence.Padding = New System.Windows.Forms.Padding(3)
        Me.tabPageSilence.TabIndex = 4
        Me.tabPageSilence.Text = "Silence Detector"
        'fraSilence
        Me.fraSilence.Controls.Add(Me.chkSendSilenceAlarmAdmin)
        Me.fraSilence.Controls.Add(Me.txtSilenceAlarmEmail)
        Me.fraSilence.Controls.Add(Me.chkSendSilenceAlarmEmail)
        Me.fraSilence.Controls.Add(Me.lblColour)
        Me.fraSilence.Controls.Add(Me.lblPulseLineColour)
        Me.fraSilence.Controls.Add(Me.lblPulseHardwareLine)
        Me.fraSilence.Controls.Add(Me.lblHardwareLineCap)
        Me.fraSilence.Controls.Add(Me.lblPulseDeviceId)
        Me.fraSilence.Controls.Add(Me.lblPulseDeviceCap)
        Me.fraSilence.Controls.Add(Me.lblPulseHardwareServer)
        Me.fraSilence.Controls.Add(Me.lblHardwareServerCap)
        Me.fraSilence.Controls.Add(Me.cmdChangePulseHardwareLine)
        Me.fraSilence.Controls.Add(Me.txtPulseSilenceAlarm)
        Me.fraSilence.Controls.Add(Me.lblPulseSeconds)
        Me.fraSilence.Controls.Add(Me.chkPulseHardwareLine)
        Me.fraSilence.Controls.Add(Me.cboSilentChannels)
        Me.fraSilence.Controls.Add(Me.lblSilentChannels)
        Me.fraSilence.Controls.Add(Me.txtSilenceEndTrigger)
        Me.fraSilence.Controls.Add(Me.lblTriggerEnd)
        Me.fraSilence.Controls.Add(Me.txtSilenceStartTrigger)
        Me.fraSilence.Controls.Add(Me.lblTriggerStart)
        Me.fraSilence.Controls.Add(Me.lblSilenceVolume)
        Me.fraSilence.Controls.Add(Me.lblVolumeAbove)
        Me.fraSilence.Controls.Add(Me.tbSilenceVolumeThreshold)
        Me.fraSilence.Controls.Add(Me.lblVolumeBelow)
        Me.fraSilence.Controls.Add(Me.lblSilenceThreshold)
        Me.fraSilence.Controls.Add(Me.chkSilenceDetection)
        Me.fraSilence.Location = New System.Drawing.Point(6, 6)
        Me.fraSilence.Name = "fraSilence"
        Me.fraSilence.Size = New System.Drawing.Size(564, 392)
        Me.fraSilence.TabIndex = 0
        Me.fraSilence.Text = "Silence detector"
        'chkSilenceDetection
        Me.chkSilenceDetection.Location = New System.Drawing.Point(10, 20)
        Me.chkSilenceDetection.Name = "chkSilenceDetection"
        Me.chkSilenceDetection.Size = New System.Drawing.Size(200, 17)
        Me.chkSilenceDetection.TabIndex = 0
        Me.chkSilenceDetection.Text = "&Detect silence"
        'lblSilenceThreshold
        Me.lblSilenceThreshold.Location = New System.Drawing.Point(10, 52)
        Me.lblSilenceThreshold.Name = "lblSilenceThreshold"
        Me.lblSilenceThreshold.Size = New System.Drawing.Size(90, 13)
        Me.lblSilenceThreshold.Text = "Threshold:"
        'lblVolumeBelow
        Me.lblVolumeBelow.Location = New System.Drawing.Point(110, 52)
        Me.lblVolumeBelow.Name = "lblVolumeBelow"
        Me.lblVolumeBelow.Size = New System.Drawing.Size(36, 13)
        Me.lblVolumeBelow.Text = "Quiet"
        'tbSilenceVolumeThreshold
        Me.tbSilenceVolumeThreshold.LargeChange = 10
        Me.tbSilenceVolumeThreshold.Location = New System.Drawing.Point(150, 44)
        Me.tbSilenceVolumeThreshold.Maximum = 100
        Me.tbSilenceVolumeThreshold.Minimum = 1
        Me.tbSilenceVolumeThreshold.Name = "tbSilenceVolumeThreshold"
        Me.tbSilenceVolumeThreshold.Size = New System.Drawing.Size(300, 45)
        Me.tbSilenceVolumeThreshold.TabIndex = 1
        Me.tbSilenceVolumeThreshold.TickFrequency = 10
        'lblVolumeAbove
        Me.lblVolumeAbove.Location = New System.Drawing.Point(456, 52)
        Me.lblVolumeAbove.Name = "lblVolumeAbove"
        Me.lblVolumeAbove.Size = New System.Drawing.Size(36, 13)
        Me.lblVolumeAbove.Text = "Loud"
        'lblSilenceVolume
        Me.lblSilenceVolume.Location = New System.Drawing.Point(500, 52)
        Me.lblSilenceVolume.Name = "lblSilenceVolume"
        Me.lblSilenceVolume.Size = New System.Drawing.Size(50, 13)
        Me.lblSilenceVolume.Text = ""
        'lblTriggerStart
        Me.lblTriggerStart.Location = New System.Drawing.Point(10, 96)
        Me.lblTriggerStart.Name = "lblTriggerStart"
        Me.lblTriggerStart.Size = New System.Drawing.Size(140, 13)
        Me.lblTriggerStart.Text = "Silent after (seconds):"
        'txtSilenceStartTrigger
        Me.txtSilenceStartTrigger.Location = New System.Drawing.Point(160, 93)
        Me.txtSilenceStartTrigger.Name = "txtSilenceStartTrigger"
        Me.txtSilenceStartTrigger.Size = New System.Drawing.Size(50, 21)
        Me.txtSilenceStartTrigger.TabIndex = 2
        Me.txtSilenceStartTrigger.TextMode = GaldeLio.USelectTextBox.TextModeEnum.Numbers
        'lblTriggerEnd
        Me.lblTriggerEnd.Location = New System.Drawing.Point(10, 122)
        Me.lblTriggerEnd.Name = "lblTriggerEnd"
        Me.lblTriggerEnd.Size = New System.Drawing.Size(140, 13)
        Me.lblTriggerEnd.Text = "Sound again after (seconds):"
        'txtSilenceEndTrigger
        Me.txtSilenceEndTrigger.Location = New System.Drawing.Point(160, 119)
        Me.txtSilenceEndTrigger.Name = "txtSilenceEndTrigger"
        Me.txtSilenceEndTrigger.Size = New System.Drawing.Size(50, 21)
        Me.txtSilenceEndTrigger.TabIndex = 3
        Me.txtSilenceEndTrigger.TextMode = GaldeLio.USelectTextBox.TextModeEnum.Numbers
        'lblSilentChannels
        Me.lblSilentChannels.Location = New System.Drawing.Point(10, 148)
        Me.lblSilentChannels.Name = "lblSilentChannels"
        Me.lblSilentChannels.Size = New System.Drawing.Size(140, 13)
        Me.lblSilentChannels.Text = "C&hannels:"
        'cboSilentChannels
        Me.cboSilentChannels.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboSilentChannels.Items.AddRange(New Object() {"Left only", "Right only", "Both"})
        Me.cboSilentChannels.Location = New System.Drawing.Point(160, 145)
        Me.cboSilentChannels.Name = "cboSilentChannels"
        Me.cboSilentChannels.Size = New System.Drawing.Size(120, 21)
        Me.cboSilentChannels.TabIndex = 4
        'chkPulseHardwareLine
        Me.chkPulseHardwareLine.Location = New System.Drawing.Point(10, 180)
        Me.chkPulseHardwareLine.Name = "chkPulseHardwareLine"
        Me.chkPulseHardwareLine.Size = New System.Drawing.Size(200, 17)
        Me.chkPulseHardwareLine.TabIndex = 5
        Me.chkPulseHardwareLine.Text = "&Pulse a hardware line"
        'lblPulseSeconds
        Me.lblPulseSeconds.Location = New System.Drawing.Point(220, 182)
        Me.lblPulseSeconds.Name = "lblPulseSeconds"
        Me.lblPulseSeconds.Size = New System.Drawing.Size(60, 13)
        Me.lblPulseSeconds.Text = "Seconds:"
        'txtPulseSilenceAlarm
        Me.txtPulseSilenceAlarm.Location = New System.Drawing.Point(284, 179)
        Me.txtPulseSilenceAlarm.Name = "txtPulseSilenceAlarm"
        Me.txtPulseSilenceAlarm.Size = New System.Drawing.Size(50, 21)
        Me.txtPulseSilenceAlarm.TabIndex = 6
        Me.txtPulseSilenceAlarm.TextMode = GaldeLio.USelectTextBox.TextModeEnum.Numbers
        'cmdChangePulseHardwareLine
        Me.cmdChangePulseHardwareLine.Location = New System.Drawing.Point(476, 176)
        Me.cmdChangePulseHardwareLine.Name = "cmdChangePulseHardwareLine"
        Me.cmdChangePulseHardwareLine.Size = New System.Drawing.Size(75, 23)
        Me.cmdChangePulseHardwareLine.TabIndex = 7
        Me.cmdChangePulseHardwareLine.Text = "C&hange..."
        'lblHardwareServerCap
        Me.lblHardwareServerCap.Location = New System.Drawing.Point(30, 206)
        Me.lblHardwareServerCap.Name = "lblHardwareServerCap"
        Me.lblHardwareServerCap.Size = New System.Drawing.Size(90, 13)
        Me.lblHardwareServerCap.Text = "Server:"
        'lblPulseHardwareServer
        Me.lblPulseHardwareServer.Location = New System.Drawing.Point(130, 206)
        Me.lblPulseHardwareServer.Name = "lblPulseHardwareServer"
        Me.lblPulseHardwareServer.Size = New System.Drawing.Size(300, 13)
        Me.lblPulseHardwareServer.Text = ""
        'lblPulseDeviceCap
        Me.lblPulseDeviceCap.Location = New System.Drawing.Point(30, 224)
        Me.lblPulseDeviceCap.Name = "lblPulseDeviceCap"
        Me.lblPulseDeviceCap.Size = New System.Drawing.Size(90, 13)
        Me.lblPulseDeviceCap.Text = "Device:"
        'lblPulseDeviceId
        Me.lblPulseDeviceId.Location = New System.Drawing.Point(130, 224)
        Me.lblPulseDeviceId.Name = "lblPulseDeviceId"
        Me.lblPulseDeviceId.Size = New System.Drawing.Size(300, 13)
        Me.lblPulseDeviceId.Text = ""
        'lblHardwareLineCap
        Me.lblHardwareLineCap.Location = New System.Drawing.Point(30, 242)
        Me.lblHardwareLineCap.Name = "lblHardwareLineCap"
        Me.lblHardwareLineCap.Size = New System.Drawing.Size(90, 13)
        Me.lblHardwareLineCap.Text = "Line:"
        'lblPulseHardwareLine
        Me.lblPulseHardwareLine.Location = New System.Drawing.Point(130, 242)
        Me.lblPulseHardwareLine.Name = "lblPulseHardwareLine"
        Me.lblPulseHardwareLine.Size = New System.Drawing.Size(300, 13)
        Me.lblPulseHardwareLine.Text = ""
        'lblPulseLineColour
        Me.lblPulseLineColour.Location = New System.Drawing.Point(30, 260)
        Me.lblPulseLineColour.Name = "lblPulseLineColour"
        Me.lblPulseLineColour.Size = New System.Drawing.Size(90, 13)
        Me.lblPulseLineColour.Text = "Colour:"
        'lblColour
        Me.lblColour.Location = New System.Drawing.Point(130, 260)
        Me.lblColour.Name = "lblColour"
        Me.lblColour.Size = New System.Drawing.Size(300, 13)
        Me.lblColour.Text = ""
        'chkSendSilenceAlarmEmail
        Me.chkSendSilenceAlarmEmail.Location = New System.Drawing.Point(10, 290)
        Me.chkSendSilenceAlarmEmail.Name = "chkSendSilenceAlarmEmail"
        Me.chkSendSilenceAlarmEmail.Size = New System.Drawing.Size(150, 17)
        Me.chkSendSilenceAlarmEmail.TabIndex = 8
        Me.chkSendSilenceAlarmEmail.Text = "Send an &e-mail to:"
        'txtSilenceAlarmEmail
        Me.txtSilenceAlarmEmail.Location = New System.Drawing.Point(160, 288)
        Me.txtSilenceAlarmEmail.Name = "txtSilenceAlarmEmail"
        Me.txtSilenceAlarmEmail.Size = New System.Drawing.Size(390, 21)
        Me.txtSilenceAlarmEmail.TabIndex = 9
        Me.txtSilenceAlarmEmail.TextMode = GaldeLio.USelectTextBox.TextModeEnum.Normal
        'chkSendSilenceAlarmAdmin
        Me.chkSendSilenceAlarmAdmin.Location = New System.Drawing.Point(10, 316)
        Me.chkSendSilenceAlarmAdmin.Name = "chkSendSilenceAlarmAdmin"
        Me.chkSendSilenceAlarmAdmin.Size = New System.Drawing.Size(400, 17)
        Me.chkSendSilenceAlarmAdmin.TabIndex = 10
        Me.chkSendSilenceAlarmAdmin.Text = "Send the &administrators' e-mail"
        'tabPageDAB
        Me.tabPageDAB.Controls.Add(Me.tabSubMetadata)
        Me.tabPageDAB.Name = "tabPageDAB"
        Me.tabPageDAB.Padding = New System.Windows.Forms.Padding(3)
        Me.tabPageDAB.TabIndex = 5
        Me.tabPageDAB.Text = "Metadata"
        'tabSubMetadata
        Me.tabSubMetadata.Controls.Add(Me.tabMetaNowPlaying)
        Me.tabSubMetadata.Controls.Add(Me.tabMetaDAB)
        Me.tabSubMetadata.Controls.Add(Me.tabMetaTwitter)
        Me.tabSubMetadata.Controls.Add(Me.tabMetaEPG)
        Me.tabSubMetadata.Location = New System.Drawing.Point(6, 6)
        Me.tabSubMetadata.Name = "tabSubMetadata"
        Me.tabSubMetadata.SelectedIndex = 0
        Me.tabSubMetadata.Size = New System.Drawing.Size(564, 392)
        Me.tabSubMetadata.TabIndex = 0
        'tabMetaNowPlaying
        Me.tabMetaNowPlaying.Controls.Add(Me.fraNowPlaying)
        Me.tabMetaNowPlaying.Name = "tabMetaNowPlaying"
        Me.tabMetaNowPlaying.Padding = New System.Windows.Forms.Padding(3)
        Me.tabMetaNowPlaying.TabIndex = 0
        Me.tabMetaNowPlaying.Text = "Now Playing"
        'fraNowPlaying
        Me.fraNowPlaying.Controls.Add(Me.txtNowPlayingPort)
        Me.fraNowPlaying.Controls.Add(Me.lblNowPlayingPort)
        Me.fraNowPlaying.Controls.Add(Me.chkListenNowPlaying)
        Me.fraNowPlaying.Location = New System.Drawing.Point(6, 6)
        Me.fraNowPlaying.Name = "fraNowPlaying"
        Me.fraNowPlaying.Size = New System.Drawing.Size(544, 80)
        Me.fraNowPlaying.TabIndex = 0
        Me.fraNowPlaying.Text = "Now Playing"
        'chkListenNowPlaying
        Me.chkListenNowPlaying.Location = New System.Drawing.Point(10, 20)
        Me.chkListenNowPlaying.Name = "chkListenNowPlaying"
        Me.chkListenNowPlaying.Size = New System.Drawing.Size(300, 17)
        Me.chkListenNowPlaying.TabIndex = 0
        Me.chkListenNowPlaying.Text = "&Listen for Now Playing metadata"
        'lblNowPlayingPort
        Me.lblNowPlayingPort.Location = New System.Drawing.Point(10, 48)
        Me.lblNowPlayingPort.Name = "lblNowPlayingPort"
        Me.lblNowPlayingPort.Size = New System.Drawing.Size(90, 13)
        Me.lblNowPlayingPort.Text = "Port:"
        'txtNowPlayingPort
        Me.txtNowPlayingPort.Location = New System.Drawing.Point(160, 45)
        Me.txtNowPlayingPort.Name = "txtNowPlayingPort"
        Me.txtNowPlayingPort.Size = New System.Drawing.Size(60, 21)
        Me.txtNowPlayingPort.TabIndex = 1
        'tabMetaDAB
        Me.tabMetaDAB.Controls.Add(Me.fraProOnly)
        Me.tabMetaDAB.Controls.Add(Me.fraDAB)
        Me.tabMetaDAB.Name = "tabMetaDAB"
        Me.tabMetaDAB.Padding = New System.Windows.Forms.Padding(3)
        Me.tabMetaDAB.TabIndex = 1
        Me.tabMetaDAB.Text = "DAB"
        'fraDAB
        Me.fraDAB.Controls.Add(Me.lblDABEmailMins)
        Me.fraDAB.Controls.Add(Me.txtDABLateEmailFrequency)
        Me.fraDAB.Controls.Add(Me.lblDABEmailAfter)
        Me.fraDAB.Controls.Add(Me.chkSendDABLateEmail)
        Me.fraDAB.Controls.Add(Me.txtDABPassThroughServicePassword)
        Me.fraDAB.Controls.Add(Me.lblDABPassServicePass)
        Me.fraDAB.Controls.Add(Me.txtDABPassThroughServiceName)
        Me.fraDAB.Controls.Add(Me.lblDABPassServiceName)
        Me.fraDAB.Controls.Add(Me.txtDABPassThroughPort)
        Me.fraDAB.Controls.Add(Me.lblDABPassPort)
        Me.fraDAB.Controls.Add(Me.txtDABPassThroughIP)
        Me.fraDAB.Controls.Add(Me.lblDabPassIP)
        Me.fraDAB.Controls.Add(Me.chkDABPassThru)
        Me.fraDAB.Controls.Add(Me.txtDABServicePassword)
        Me.fraDAB.Controls.Add(Me.lblDABServicePassword)
        Me.fraDAB.Controls.Add(Me.txtDABServiceName)
        Me.fraDAB.Controls.Add(Me.lblDABServiceName)
        Me.fraDAB.Controls.Add(Me.txtDABPort)
        Me.fraDAB.Controls.Add(Me.lblDABListenPort)
        Me.fraDAB.Controls.Add(Me.chkEnableDAB)
        Me.fraDAB.Location = New System.Drawing.Point(6, 6)
        Me.fraDAB.Name = "fraDAB"
        Me.fraDAB.Size = New System.Drawing.Size(544, 320)
        Me.fraDAB.TabIndex = 0
        Me.fraDAB.Text = "DAB"
        'chkEnableDAB
        Me.chkEnableDAB.Location = New System.Drawing.Point(10, 20)
        Me.chkEnableDAB.Name = "chkEnableDAB"
        Me.chkEnableDAB.Size = New System.Drawing.Size(300, 17)
        Me.chkEnableDAB.TabIndex = 0
        Me.chkEnableDAB.Text = "&Enable DAB logging"
        'lblDABListenPort
        Me.lblDABListenPort.Location = New System.Drawing.Point(10, 48)
        Me.lblDABListenPort.Name = "lblDABListenPort"
        Me.lblDABListenPort.Size = New System.Drawing.Size(140, 13)
        Me.lblDABListenPort.Text = "Port:"
        'txtDABPort
        Me.txtDABPort.Location = New System.Drawing.Point(160, 45)
        Me.txtDABPort.Name = "txtDABPort"
        Me.txtDABPort.Size = New System.Drawing.Size(60, 21)
        Me.txtDABPort.TabIndex = 1
        Me.txtDABPort.TextMode = GaldeLio.USelectTextBox.TextModeEnum.Numbers
        'lblDABServiceName
        Me.lblDABServiceName.Location = New System.Drawing.Point(10, 74)
        Me.lblDABServiceName.Name = "lblDABServiceName"
        Me.lblDABServiceName.Size = New System.Drawing.Size(140, 13)
        Me.lblDABServiceName.Text = "Service name:"
        'txtDABServiceName
        Me.txtDABServiceName.Location = New System.Drawing.Point(160, 71)
        Me.txtDABServiceName.Name = "txtDABServiceName"
        Me.txtDABServiceName.Size = New System.Drawing.Size(200, 21)
        Me.txtDABServiceName.TabIndex = 2
        Me.txtDABServiceName.TextMode = GaldeLio.USelectTextBox.TextModeEnum.Normal
        'lblDABServicePassword
        Me.lblDABServicePassword.Location = New System.Drawing.Point(10, 100)
        Me.lblDABServicePassword.Name = "lblDABServicePassword"
        Me.lblDABServicePassword.Size = New System.Drawing.Size(140, 13)
        Me.lblDABServicePassword.Text = "Service password:"
        'txtDABServicePassword
        Me.txtDABServicePassword.Location = New System.Drawing.Point(160, 97)
        Me.txtDABServicePassword.Name = "txtDABServicePassword"
        Me.txtDABServicePassword.Size = New System.Drawing.Size(200, 21)
        Me.txtDABServicePassword.TabIndex = 3
        Me.txtDABServicePassword.TextMode = GaldeLio.USelectTextBox.TextModeEnum.Normal
        Me.txtDABServicePassword.UseSystemPasswordChar = True
        'chkDABPassThru
        Me.chkDABPassThru.Location = New System.Drawing.Point(10, 128)
        Me.chkDABPassThru.Name = "chkDABPassThru"
        Me.chkDABPassThru.Size = New System.Drawing.Size(300, 17)
        Me.chkDABPassThru.TabIndex = 4
        Me.chkDABPassThru.Text = "&Pass the DAB data through to:"
        'lblDabPassIP
        Me.lblDabPassIP.Location = New System.Drawing.Point(30, 156)
        Me.lblDabPassIP.Name = "lblDabPassIP"
        Me.lblDabPassIP.Size = New System.Drawing.Size(120, 13)
        Me.lblDabPassIP.Text = "Address:"
        'txtDABPassThroughIP
        Me.txtDABPassThroughIP.Location = New System.Drawing.Point(160, 153)
        Me.txtDABPassThroughIP.Name = "txtDABPassThroughIP"
        Me.txtDABPassThroughIP.Size = New System.Drawing.Size(200, 21)
        Me.txtDABPassThroughIP.TabIndex = 5
        Me.txtDABPassThroughIP.TextMode = GaldeLio.USelectTextBox.TextModeEnum.Normal
        'lblDABPassPort
        Me.lblDABPassPort.Location = New System.Drawing.Point(30, 182)
        Me.lblDABPassPort.Name = "lblDABPassPort"
        Me.lblDABPassPort.Size = New System.Drawing.Size(120, 13)
        Me.lblDABPassPort.Text = "Port:"
        'txtDABPassThroughPort
        Me.txtDABPassThroughPort.Location = New System.Drawing.Point(160, 179)
        Me.txtDABPassThroughPort.Name = "txtDABPassThroughPort"
        Me.txtDABPassThroughPort.Size = New System.Drawing.Size(60, 21)
        Me.txtDABPassThroughPort.TabIndex = 6
        Me.txtDABPassThroughPort.TextMode = GaldeLio.USelectTextBox.TextModeEnum.Numbers
        'lblDABPassServiceName
        Me.lblDABPassServiceName.Location = New System.Drawing.Point(30, 208)
        Me.lblDABPassServiceName.Name = "lblDABPassServiceName"
        Me.lblDABPassServiceName.Size = New System.Drawing.Size(120, 13)
        Me.lblDABPassServiceName.Text = "Service name:"
        'txtDABPassThroughServiceName
        Me.txtDABPassThroughServiceName.Location = New System.Drawing.Point(160, 205)
        Me.txtDABPassThroughServiceName.Name = "txtDABPassThroughServiceName"
        Me.txtDABPassThroughServiceName.Size = New System.Drawing.Size(200, 21)
        Me.txtDABPassThroughServiceName.TabIndex = 7
        Me.txtDABPassThroughServiceName.TextMode = GaldeLio.USelectTextBox.TextModeEnum.Normal
        'lblDABPassServicePass
        Me.lblDABPassServicePass.Location = New System.Drawing.Point(30, 234)
        Me.lblDABPassServicePass.Name = "lblDABPassServicePass"
        Me.lblDABPassServicePass.Size = New System.Drawing.Size(120, 13)
        Me.lblDABPassServicePass.Text = "Service password:"
        'txtDABPassThroughServicePassword
        Me.txtDABPassThroughServicePassword.Location = New System.Drawing.Point(160, 231)
        Me.txtDABPassThroughServicePassword.Name = "txtDABPassThroughServicePassword"
        Me.txtDABPassThroughServicePassword.Size = New System.Drawing.Size(200, 21)
        Me.txtDABPassThroughServicePassword.TabIndex = 8
        Me.txtDABPassThroughServicePassword.TextMode = GaldeLio.USelectTextBox.TextModeEnum.Normal
        Me.txtDABPassThroughServicePassword.UseSystemPasswordChar = True
        'chkSendDABLateEmail
        Me.chkSendDABLateEmail.Location = New System.Drawing.Point(10, 264)
        Me.chkSendDABLateEmail.Name = "chkSendDABLateEmail"
        Me.chkSendDABLateEmail.Size = New System.Drawing.Size(400, 17)
        Me.chkSendDABLateEmail.TabIndex = 9
        Me.chkSendDABLateEmail.Text = "Send an e-mail when the DAB updates are la&te"
        'lblDABEmailAfter
        Me.lblDABEmailAfter.Location = New System.Drawing.Point(30, 292)
        Me.lblDABEmailAfter.Name = "lblDABEmailAfter"
        Me.lblDABEmailAfter.Size = New System.Drawing.Size(120, 13)
        Me.lblDABEmailAfter.Text = "after"
        'txtDABLateEmailFrequency
        Me.txtDABLateEmailFrequency.Location = New System.Drawing.Point(160, 289)
        Me.txtDABLateEmailFrequency.Name = "txtDABLateEmailFrequency"
        Me.txtDABLateEmailFrequency.Size = New System.Drawing.Size(60, 21)
        Me.txtDABLateEmailFrequency.TabIndex = 10
        'lblDABEmailMins
        Me.lblDABEmailMins.Location = New System.Drawing.Point(226, 292)
        Me.lblDABEmailMins.Name = "lblDABEmailMins"
        Me.lblDABEmailMins.Size = New System.Drawing.Size(60, 13)
        Me.lblDABEmailMins.Text = "minutes"
        'fraProOnly
        Me.fraProOnly.Controls.Add(Me.lblProOnly)
        Me.fraProOnly.Location = New System.Drawing.Point(6, 6)
        Me.fraProOnly.Name = "fraProOnly"
        Me.fraProOnly.Size = New System.Drawing.Size(544, 320)
        Me.fraProOnly.TabIndex = 1
        Me.fraProOnly.Text = ""
        Me.fraProOnly.Visible = False
        'lblProOnly
        Me.lblProOnly.Location = New System.Drawing.Point(10, 150)
        Me.lblProOnly.Name = "lblProOnly"
        Me.lblProOnly.Size = New System.Drawing.Size(520, 13)
        Me.lblProOnly.Text = ""
        Me.lblProOnly.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        'tabMetaTwitter
        Me.tabMetaTwitter.Controls.Add(Me.fraTwitter)
        Me.tabMetaTwitter.Name = "tabMetaTwitter"
        Me.tabMetaTwitter.Padding = New System.Windows.Forms.Padding(3)
        Me.tabMetaTwitter.TabIndex = 2
        Me.tabMetaTwitter.Text = "Twitter"
        'fraTwitter
        Me.fraTwitter.Controls.Add(Me.txtTwitterAccounts)
        Me.fraTwitter.Controls.Add(Me.lblTwitterAccounts)
        Me.fraTwitter.Controls.Add(Me.chkImportTwitter)
        Me.fraTwitter.Location = New System.Drawing.Point(6, 6)
        Me.fraTwitter.Name = "fraTwitter"
        Me.fraTwitter.Size = New System.Drawing.Size(544, 200)
        Me.fraTwitter.TabIndex = 0
        Me.fraTwitter.Text = "Twitter"
        'chkImportTwitter
        Me.chkImportTwitter.Location = New System.Drawing.Point(10, 20)
        Me.chkImportTwitter.Name = "chkImportTwitter"
        Me.chkImportTwitter.Size = New System.Drawing.Size(300, 17)
        Me.chkImportTwitter.TabIndex = 0
        Me.chkImportTwitter.Text = "&Capture tweets"
        'lblTwitterAccounts
        Me.lblTwitterAccounts.Location = New System.Drawing.Point(10, 48)
        Me.lblTwitterAccounts.Name = "lblTwitterAccounts"
        Me.lblTwitterAccounts.Size = New System.Drawing.Size(90, 13)
        Me.lblTwitterAccounts.Text = "Accounts:"
        'txtTwitterAccounts
        Me.txtTwitterAccounts.Location = New System.Drawing.Point(110, 45)
        Me.txtTwitterAccounts.Multiline = True
        Me.txtTwitterAccounts.Name = "txtTwitterAccounts"
        Me.txtTwitterAccounts.Size = New System.Drawing.Size(420, 140)
        Me.txtTwitterAccounts.TabIndex = 1
        'tabMetaEPG
        Me.tabMetaEPG.Controls.Add(Me.fraEPG)
        Me.tabMetaEPG.Name = "tabMetaEPG"
        Me.tabMetaEPG.Padding = New System.Windows.Forms.Padding(3)
        Me.tabMetaEPG.TabIndex = 3
        Me.tabMetaEPG.Text = "EPG"
        'fraEPG
        Me.fraEPG.Controls.Add(Me.lblLateEPGMins)
        Me.fraEPG.Controls.Add(Me.txtLateEPGEmailMins)
        Me.fraEPG.Controls.Add(Me.lblLateEPGAfter)
        Me.fraEPG.Controls.Add(Me.chkLateEPGEmail)
        Me.fraEPG.Controls.Add(Me.txtEPGPort)
        Me.fraEPG.Controls.Add(Me.lblEPGPort)
        Me.fraEPG.Controls.Add(Me.chkImportEPG)
        Me.fraEPG.Location = New System.Drawing.Point(6, 6)
        Me.fraEPG.Name = "fraEPG"
        Me.fraEPG.Size = New System.Drawing.Size(544, 130)
        Me.fraEPG.TabIndex = 0
        Me.fraEPG.Text = "EPG"
        'chkImportEPG
        Me.chkImportEPG.Location = New System.Drawing.Point(10, 20)
        Me.chkImportEPG.Name = "chkImportEPG"
        Me.chkImportEPG.Size = New System.Drawing.Size(300, 17)
        Me.chkImportEPG.TabIndex = 0
        Me.chkImportEPG.Text = "&Import the EPG"
        'lblEPGPort
        Me.lblEPGPort.Location = New System.Drawing.Point(10, 48)
        Me.lblEPGPort.Name = "lblEPGPort"
        Me.lblEPGPort.Size = New System.Drawing.Size(90, 13)
        Me.lblEPGPort.Text = "Port:"
        'txtEPGPort
        Me.txtEPGPort.Location = New System.Drawing.Point(160, 45)
        Me.txtEPGPort.Name = "txtEPGPort"
        Me.txtEPGPort.Size = New System.Drawing.Size(60, 21)
        Me.txtEPGPort.TabIndex = 1
        Me.txtEPGPort.TextMode = GaldeLio.USelectTextBox.TextModeEnum.Numbers
        'chkLateEPGEmail
        Me.chkLateEPGEmail.Location = New System.Drawing.Point(10, 76)
        Me.chkLateEPGEmail.Name = "chkLateEPGEmail"
        Me.chkLateEPGEmail.Size = New System.Drawing.Size(400, 17)
        Me.chkLateEPGEmail.TabIndex = 2
        Me.chkLateEPGEmail.Text = "Send an e-mail when the EPG is &late"
        'lblLateEPGAfter
        Me.lblLateEPGAfter.Location = New System.Drawing.Point(30, 102)
        Me.lblLateEPGAfter.Name = "lblLateEPGAfter"
        Me.lblLateEPGAfter.Size = New System.Drawing.Size(120, 13)
        Me.lblLateEPGAfter.Text = "after"
        'txtLateEPGEmailMins
        Me.txtLateEPGEmailMins.Location = New System.Drawing.Point(160, 99)
        Me.txtLateEPGEmailMins.Name = "txtLateEPGEmailMins"
        Me.txtLateEPGEmailMins.Size = New System.Drawing.Size(60, 21)
        Me.txtLateEPGEmailMins.TabIndex = 3
        Me.txtLateEPGEmailMins.TextMode = GaldeLio.USelectTextBox.TextModeEnum.Numbers
        'lblLateEPGMins
        Me.lblLateEPGMins.Location = New System.Drawing.Point(226, 102)
        Me.lblLateEPGMins.Name = "lblLateEPGMins"
        Me.lblLateEPGMins.Size = New System.Drawing.Size(60, 13)
        Me.lblLateEPGMins.Text = "minutes"
        'lblDBID
        Me.lblDBID.Location = New System.Drawing.Point(8, 489)
        Me.lblDBID.Name = "lblDBID"
        Me.lblDBID.Size = New System.Drawing.Size(100, 13)
        Me.lblDBID.Text = ""
        'lblSaving
        Me.lblSaving.Location = New System.Drawing.Point(120, 489)
        Me.lblSaving.Name = "lblSaving"
        Me.lblSaving.Size = New System.Drawing.Size(200, 13)
        Me.lblSaving.Text = "Saving..."
        Me.lblSaving.Visible = False
        'cmdSave
        Me.cmdSave.Enabled = False
        Me.cmdSave.Location = New System.Drawing.Point(436, 484)
        Me.cmdSave.Name = "cmdSave"
        Me.cmdSave.Size = New System.Drawing.Size(75, 23)
        Me.cmdSave.TabIndex = 1
        Me.cmdSave.Text = "&Save"
        'cmdCancel
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(517, 484)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancel.TabIndex = 2
        Me.cmdCancel.Text = "Cancel"
        'dlgDestDir
        'imgHardware
        Me.imgHardware.ImageStream = CType(resources.GetObject("imgHardware.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgHardware.TransparentColor = System.Drawing.Color.Transparent
        Me.imgHardware.Images.SetKeyName(0, "cross16x16-trans.gif")
        Me.imgHardware.Images.SetKeyName(1, "tick16x16-trans.gif")
        Me.imgHardware.Images.SetKeyName(2, "NetworkBad.gif")
        'cmsMetadata
        Me.cmsMetadata.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuCopyMetadata})
        Me.cmsMetadata.Name = "cmsMetadata"
        Me.cmsMetadata.TabIndex = 0
        'mnuCopyMetadata
        Me.mnuCopyMetadata.Name = "mnuCopyMetadata"
        Me.mnuCopyMetadata.Text = "&Copy"
        'frmStream
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(600, 516)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdSave)
        Me.Controls.Add(Me.lblSaving)
        Me.Controls.Add(Me.lblDBID)
        Me.Controls.Add(Me.tabMain)
        Me.Controls.Add(Me.lblBannerText)
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmStream"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Log Settings"
        Me.fraEPG.ResumeLayout(False)
        Me.fraEPG.PerformLayout()
        Me.tabMetaEPG.ResumeLayout(False)
        Me.tabMetaEPG.PerformLayout()
        Me.fraTwitter.ResumeLayout(False)
        Me.fraTwitter.PerformLayout()
        Me.tabMetaTwitter.ResumeLayout(False)
        Me.tabMetaTwitter.PerformLayout()
        Me.fraProOnly.ResumeLayout(False)
        Me.fraProOnly.PerformLayout()
        Me.fraDAB.ResumeLayout(False)
        Me.fraDAB.PerformLayout()
        Me.tabMetaDAB.ResumeLayout(False)
        Me.tabMetaDAB.PerformLayout()
        Me.fraNowPlaying.ResumeLayout(False)
        Me.fraNowPlaying.PerformLayout()
        Me.tabMetaNowPlaying.ResumeLayout(False)
        Me.tabMetaNowPlaying.PerformLayout()
        Me.tabSubMetadata.ResumeLayout(False)
        Me.tabPageDAB.ResumeLayout(False)
        Me.tabPageDAB.PerformLayout()
        Me.fraSilence.ResumeLayout(False)
        Me.fraSilence.PerformLayout()
        Me.tabPageSilence.ResumeLayout(False)
        Me.tabPageSilence.PerformLayout()
        Me.fraNoHardware.ResumeLayout(False)
        Me.fraNoHardware.PerformLayout()
        Me.fraHardware.ResumeLayout(False)
        Me.fraHardware.PerformLayout()
        Me.tabPageHardware.ResumeLayout(False)
        Me.tabPageHardware.PerformLayout()
        Me.fraMetadata.ResumeLayout(False)
        Me.fraMetadata.PerformLayout()
        Me.fraSourceURL.ResumeLayout(False)
        Me.fraSourceURL.PerformLayout()
        Me.fraSourceDevice.ResumeLayout(False)
        Me.fraSourceDevice.PerformLayout()
        Me.fraAudioSource.ResumeLayout(False)
        Me.fraAudioSource.PerformLayout()
        Me.pageAudio.ResumeLayout(False)
        Me.pageAudio.PerformLayout()
        Me.GroupBox8.ResumeLayout(False)
        Me.GroupBox8.PerformLayout()
        Me.GroupBox9.ResumeLayout(False)
        Me.GroupBox9.PerformLayout()
        Me.GroupBox5.ResumeLayout(False)
        Me.GroupBox5.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.fraArchivePeriods.ResumeLayout(False)
        Me.fraArchivePeriods.PerformLayout()
        Me.fraCreatePreviews.ResumeLayout(False)
        Me.fraCreatePreviews.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.TabPage3.ResumeLayout(False)
        Me.TabPage3.PerformLayout()
        Me.fraDestination.ResumeLayout(False)
        Me.fraDestination.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.tabMain.ResumeLayout(False)
        CType(Me.PictureBox3, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox4, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.tbSilenceVolumeThreshold, System.ComponentModel.ISupportInitialize).EndInit()
        Me.cmsMetadata.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents cmdSave As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents dlgDestDir As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents lblBannerText As System.Windows.Forms.Label
    Friend WithEvents tabPageDAB As System.Windows.Forms.TabPage
    Friend WithEvents fraDAB As System.Windows.Forms.GroupBox
    Friend WithEvents lblDABPassServiceName As System.Windows.Forms.Label
    Friend WithEvents lblDABPassServicePass As System.Windows.Forms.Label
    Friend WithEvents lblDabPassIP As System.Windows.Forms.Label
    Friend WithEvents lblDABServicePassword As System.Windows.Forms.Label
    Friend WithEvents lblDABServiceName As System.Windows.Forms.Label
    Friend WithEvents chkEnableDAB As CheckBox
    Friend WithEvents tabPageSilence As TabPage
    Friend WithEvents fraSilence As GroupBox
    Friend WithEvents lblPulseSeconds As Label
    Friend WithEvents chkSendSilenceAlarmAdmin As CheckBox
    Friend WithEvents chkSendSilenceAlarmEmail As CheckBox
    Friend WithEvents chkPulseHardwareLine As CheckBox
    Friend WithEvents lblSilenceVolume As Label
    Friend WithEvents tbSilenceVolumeThreshold As TrackBar
    Friend WithEvents chkSilenceDetection As CheckBox
    Friend WithEvents tabPageHardware As TabPage
    Friend WithEvents pageAudio As TabPage
    Friend WithEvents fraMetadata As GroupBox
    Friend WithEvents txtMetadataFormat As TextBox
    Friend WithEvents lblMetadataFormat As Label
    Friend WithEvents chkMetadata As CheckBox
    Friend WithEvents fraSourceURL As GroupBox
    Friend WithEvents PictureBox4 As PictureBox
    Friend WithEvents cmdTest As Button
    Friend WithEvents Label3 As Label
    Friend WithEvents fraSourceDevice As GroupBox
    Friend WithEvents cboRecordChannels As ComboBox
    Friend WithEvents cboSourceDevice As ComboBox
    Friend WithEvents Label7 As Label
    Friend WithEvents fraAudioSource As GroupBox
    Friend WithEvents PictureBox3 As PictureBox
    Friend WithEvents optNetStream As RadioButton
    Friend WithEvents Label1 As Label
    Friend WithEvents optSoundcard As RadioButton
    Friend WithEvents TabPage3 As TabPage
    Friend WithEvents fraArchivePeriods As GroupBox
    Friend WithEvents lblStandardHours As Label
    Friend WithEvents lblStandardDays As Label
    Friend WithEvents TabPage1 As TabPage
    Friend WithEvents fraDestination As GroupBox
    Friend WithEvents cmdDestDir As Button
    Friend WithEvents Label4 As Label
    Friend WithEvents txtArchiveFolder As TextBox
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents txtDescription As TextBox
    Friend WithEvents lblDescription As Label
    Friend WithEvents Label10 As Label
    Friend WithEvents tabMain As TabControl
    Friend WithEvents lblSaving As Label
    Friend WithEvents lblShareLogDir As Label
    Friend WithEvents lblInvalidLogDir As Label
End Class
