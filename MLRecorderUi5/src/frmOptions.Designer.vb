Option Explicit On

Imports System.ComponentModel
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmOptions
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

	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer

	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.  
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmOptions))
        Me.cmdApply = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.imgTreeIcons = New System.Windows.Forms.ImageList(Me.components)
        Me.lblPriority = New System.Windows.Forms.Label()
        Me.cboPriority = New System.Windows.Forms.ComboBox()
        Me.lblMinsPast = New System.Windows.Forms.Label()
        Me.lblStartTime = New System.Windows.Forms.Label()
        Me.lblNotificationsTo = New System.Windows.Forms.Label()
        Me.lvwEmails = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.lblFromAddress = New System.Windows.Forms.Label()
        Me.lblMailServer = New System.Windows.Forms.Label()
        Me.tabMain = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.lblDisks = New System.Windows.Forms.Label()
        Me.txtDiskSizeThreshold = New GaldeLio.USelectTextBox()
        Me.txtDisks = New GaldeLio.USelectTextBox()
        Me.lblDiskSpaceThreshold = New System.Windows.Forms.Label()
        Me.lblDiskSpaceGb = New System.Windows.Forms.Label()
        Me.lblDiskSpaceNote = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.updLogProcessorConcurrency = New System.Windows.Forms.NumericUpDown()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cboLogProcessorInterval = New System.Windows.Forms.ComboBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.cboPlaybackPathRoot = New System.Windows.Forms.ComboBox()
        Me.lblPlaybackRootBackslashes = New System.Windows.Forms.Label()
        Me.lblPlaybackRoot = New System.Windows.Forms.Label()
        Me.fraAutomaticLogon = New System.Windows.Forms.GroupBox()
        Me.lblAutoLogonAccount = New System.Windows.Forms.Label()
        Me.cmdAutoLogonChange = New System.Windows.Forms.Button()
        Me.lblAutoLogonStatus = New System.Windows.Forms.Label()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.fraHardwareServers = New System.Windows.Forms.GroupBox()
        Me.lblQueryingServer = New System.Windows.Forms.Label()
        Me.cmdTestServers = New System.Windows.Forms.Button()
        Me.lblHardwareServers = New System.Windows.Forms.Label()
        Me.lvwHardwareServers = New System.Windows.Forms.ListView()
        Me.ColumnHeader3 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader4 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader5 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.imgHardware = New System.Windows.Forms.ImageList(Me.components)
        Me.cmdEditHardware = New System.Windows.Forms.Button()
        Me.cmdAddHardware = New System.Windows.Forms.Button()
        Me.cmdRemoveHardware = New System.Windows.Forms.Button()
        Me.TabPage5 = New System.Windows.Forms.TabPage()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.lblEmailUsername = New System.Windows.Forms.Label()
        Me.chkUseEmailCredentials = New System.Windows.Forms.CheckBox()
        Me.chkEmailSSL = New System.Windows.Forms.CheckBox()
        Me.txtFromEmail = New GaldeLio.USelectTextBox()
        Me.lblEmailPassword = New System.Windows.Forms.Label()
        Me.txtMailServer = New GaldeLio.USelectTextBox()
        Me.txtEmailPassword = New System.Windows.Forms.TextBox()
        Me.lblEmailPort = New System.Windows.Forms.Label()
        Me.txtEmailUsername = New System.Windows.Forms.TextBox()
        Me.txtEmailPort = New GaldeLio.USelectTextBox()
        Me.cmdSendTestEmail = New System.Windows.Forms.Button()
        Me.TabPage4 = New System.Windows.Forms.TabPage()
        Me.cmdAddEmail = New System.Windows.Forms.Button()
        Me.cmdEditEmail = New System.Windows.Forms.Button()
        Me.cmdRemoveEmail = New System.Windows.Forms.Button()
        Me.TabPage8 = New System.Windows.Forms.TabPage()
        Me.chkEmailLateEPG = New System.Windows.Forms.CheckBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.chkEmailRecorderFailedToStart = New System.Windows.Forms.CheckBox()
        Me.dtLimitLowDiskSpace = New System.Windows.Forms.DateTimePicker()
        Me.dtLimitLowDiskSpaceLogsStopped = New System.Windows.Forms.DateTimePicker()
        Me.dtLimitRecorderFailedToStart = New System.Windows.Forms.DateTimePicker()
        Me.chkLimitLowDiskSpaceLogsStopped = New System.Windows.Forms.CheckBox()
        Me.chkLimitRecorderFailedToStart = New System.Windows.Forms.CheckBox()
        Me.chkLimitLowDiskSpace = New System.Windows.Forms.CheckBox()
        Me.chkEmailLogProcessor = New System.Windows.Forms.CheckBox()
        Me.chkEmailDiskSpaceLogsStopped = New System.Windows.Forms.CheckBox()
        Me.chkEmailLowDiskSpace = New System.Windows.Forms.CheckBox()
        Me.chkEmailRecorderExit = New System.Windows.Forms.CheckBox()
        Me.chkEmailShortFile = New System.Windows.Forms.CheckBox()
        Me.chkEmailLateDAB = New System.Windows.Forms.CheckBox()
        Me.lblBannerText = New System.Windows.Forms.Label()
        Me.tabMain.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        CType(Me.updLogProcessorConcurrency, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox3.SuspendLayout()
        Me.fraAutomaticLogon.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.fraHardwareServers.SuspendLayout()
        Me.TabPage5.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        Me.TabPage4.SuspendLayout()
        Me.TabPage8.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdApply
        '
        Me.cmdApply.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdApply.Enabled = False
        Me.cmdApply.Location = New System.Drawing.Point(596, 474)
        Me.cmdApply.Name = "cmdApply"
        Me.cmdApply.Size = New System.Drawing.Size(75, 23)
        Me.cmdApply.TabIndex = 4
        Me.cmdApply.Text = "Apply"
        Me.cmdApply.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(515, 474)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancel.TabIndex = 3
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.Location = New System.Drawing.Point(434, 474)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(75, 23)
        Me.cmdOK.TabIndex = 2
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'imgTreeIcons
        '
        Me.imgTreeIcons.ImageStream = CType(resources.GetObject("imgTreeIcons.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgTreeIcons.TransparentColor = System.Drawing.Color.Transparent
        Me.imgTreeIcons.Images.SetKeyName(0, "Email16x16.gif")
        Me.imgTreeIcons.Images.SetKeyName(1, "Lock16x16.bmp")
        Me.imgTreeIcons.Images.SetKeyName(2, "HardwareCard.gif")
        Me.imgTreeIcons.Images.SetKeyName(3, "SQLDatabase18x18trans.gif")
        Me.imgTreeIcons.Images.SetKeyName(4, "waveIcon.gif")
        Me.imgTreeIcons.Images.SetKeyName(5, "Cog16.png")
        '
        'lblPriority
        '
        Me.lblPriority.AutoSize = True
        Me.lblPriority.Location = New System.Drawing.Point(223, 28)
        Me.lblPriority.Name = "lblPriority"
        Me.lblPriority.Size = New System.Drawing.Size(45, 13)
        Me.lblPriority.TabIndex = 4
        Me.lblPriority.Text = "Priority:"
        '
        'cboPriority
        '
        Me.cboPriority.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboPriority.FormattingEnabled = True
        Me.cboPriority.Location = New System.Drawing.Point(226, 44)
        Me.cboPriority.Name = "cboPriority"
        Me.cboPriority.Size = New System.Drawing.Size(120, 21)
        Me.cboPriority.TabIndex = 5
        '
        'lblMinsPast
        '
        Me.lblMinsPast.AutoSize = True
        Me.lblMinsPast.Location = New System.Drawing.Point(151, 47)
        Me.lblMinsPast.Name = "lblMinsPast"
        Me.lblMinsPast.Size = New System.Drawing.Size(44, 13)
        Me.lblMinsPast.TabIndex = 3
        Me.lblMinsPast.Text = "minutes"
        '
        'lblStartTime
        '
        Me.lblStartTime.AutoSize = True
        Me.lblStartTime.Location = New System.Drawing.Point(21, 29)
        Me.lblStartTime.Name = "lblStartTime"
        Me.lblStartTime.Size = New System.Drawing.Size(49, 13)
        Me.lblStartTime.TabIndex = 0
        Me.lblStartTime.Text = "Interval:"
        '
        'lblNotificationsTo
        '
        Me.lblNotificationsTo.AutoSize = True
        Me.lblNotificationsTo.Location = New System.Drawing.Point(20, 20)
        Me.lblNotificationsTo.Name = "lblNotificationsTo"
        Me.lblNotificationsTo.Size = New System.Drawing.Size(109, 13)
        Me.lblNotificationsTo.TabIndex = 7
        Me.lblNotificationsTo.Text = "Send notifications to:"
        '
        'lvwEmails
        '
        Me.lvwEmails.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvwEmails.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1, Me.ColumnHeader2})
        Me.lvwEmails.FullRowSelect = True
        Me.lvwEmails.HideSelection = False
        Me.lvwEmails.Location = New System.Drawing.Point(23, 36)
        Me.lvwEmails.MultiSelect = False
        Me.lvwEmails.Name = "lvwEmails"
        Me.lvwEmails.ShowGroups = False
        Me.lvwEmails.Size = New System.Drawing.Size(506, 194)
        Me.lvwEmails.TabIndex = 8
        Me.lvwEmails.UseCompatibleStateImageBehavior = False
        Me.lvwEmails.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "Name"
        Me.ColumnHeader1.Width = 206
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "Email Address"
        Me.ColumnHeader2.Width = 273
        '
        'lblFromAddress
        '
        Me.lblFromAddress.AutoSize = True
        Me.lblFromAddress.Location = New System.Drawing.Point(32, 86)
        Me.lblFromAddress.Name = "lblFromAddress"
        Me.lblFromAddress.Size = New System.Drawing.Size(103, 13)
        Me.lblFromAddress.TabIndex = 4
        Me.lblFromAddress.Text = "From Email address:"
        '
        'lblMailServer
        '
        Me.lblMailServer.AutoSize = True
        Me.lblMailServer.Location = New System.Drawing.Point(32, 25)
        Me.lblMailServer.Name = "lblMailServer"
        Me.lblMailServer.Size = New System.Drawing.Size(101, 13)
        Me.lblMailServer.TabIndex = 0
        Me.lblMailServer.Text = "Mail Server (SMTP):"
        '
        'tabMain
        '
        Me.tabMain.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tabMain.Controls.Add(Me.TabPage1)
        Me.tabMain.Controls.Add(Me.TabPage2)
        Me.tabMain.Controls.Add(Me.TabPage5)
        Me.tabMain.ImageList = Me.imgTreeIcons
        Me.tabMain.Location = New System.Drawing.Point(12, 54)
        Me.tabMain.Name = "tabMain"
        Me.tabMain.SelectedIndex = 0
        Me.tabMain.Size = New System.Drawing.Size(659, 409)
        Me.tabMain.TabIndex = 1
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.GroupBox1)
        Me.TabPage1.Controls.Add(Me.GroupBox2)
        Me.TabPage1.Controls.Add(Me.GroupBox3)
        Me.TabPage1.Controls.Add(Me.fraAutomaticLogon)
        Me.TabPage1.ImageIndex = 3
        Me.TabPage1.Location = New System.Drawing.Point(4, 23)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(651, 382)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "General"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.lblDisks)
        Me.GroupBox1.Controls.Add(Me.txtDiskSizeThreshold)
        Me.GroupBox1.Controls.Add(Me.txtDisks)
        Me.GroupBox1.Controls.Add(Me.lblDiskSpaceThreshold)
        Me.GroupBox1.Controls.Add(Me.lblDiskSpaceGb)
        Me.GroupBox1.Controls.Add(Me.lblDiskSpaceNote)
        Me.GroupBox1.Location = New System.Drawing.Point(6, 291)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(639, 85)
        Me.GroupBox1.TabIndex = 3
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Disk to monitor for low disk space"
        '
        'lblDisks
        '
        Me.lblDisks.AutoSize = True
        Me.lblDisks.Location = New System.Drawing.Point(21, 29)
        Me.lblDisks.Name = "lblDisks"
        Me.lblDisks.Size = New System.Drawing.Size(35, 13)
        Me.lblDisks.TabIndex = 0
        Me.lblDisks.Text = "Disks:"
        '
        'txtDiskSizeThreshold
        '
        Me.txtDiskSizeThreshold.Location = New System.Drawing.Point(432, 45)
        Me.txtDiskSizeThreshold.MaxLength = 5
        Me.txtDiskSizeThreshold.Name = "txtDiskSizeThreshold"
        Me.txtDiskSizeThreshold.Size = New System.Drawing.Size(57, 21)
        Me.txtDiskSizeThreshold.TabIndex = 4
        Me.txtDiskSizeThreshold.TextMode = GaldeLio.USelectTextBox.TextModeEnum.Numbers
        '
        'txtDisks
        '
        Me.txtDisks.Location = New System.Drawing.Point(24, 45)
        Me.txtDisks.MaxLength = 20
        Me.txtDisks.Name = "txtDisks"
        Me.txtDisks.Size = New System.Drawing.Size(100, 21)
        Me.txtDisks.TabIndex = 1
        Me.txtDisks.TextMode = GaldeLio.USelectTextBox.TextModeEnum.Normal
        '
        'lblDiskSpaceThreshold
        '
        Me.lblDiskSpaceThreshold.AutoSize = True
        Me.lblDiskSpaceThreshold.Location = New System.Drawing.Point(429, 29)
        Me.lblDiskSpaceThreshold.Name = "lblDiskSpaceThreshold"
        Me.lblDiskSpaceThreshold.Size = New System.Drawing.Size(113, 13)
        Me.lblDiskSpaceThreshold.TabIndex = 3
        Me.lblDiskSpaceThreshold.Text = "Notification threshold:"
        '
        'lblDiskSpaceGb
        '
        Me.lblDiskSpaceGb.AutoSize = True
        Me.lblDiskSpaceGb.Location = New System.Drawing.Point(495, 48)
        Me.lblDiskSpaceGb.Name = "lblDiskSpaceGb"
        Me.lblDiskSpaceGb.Size = New System.Drawing.Size(21, 13)
        Me.lblDiskSpaceGb.TabIndex = 5
        Me.lblDiskSpaceGb.Text = "MB"
        '
        'lblDiskSpaceNote
        '
        Me.lblDiskSpaceNote.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDiskSpaceNote.Location = New System.Drawing.Point(130, 44)
        Me.lblDiskSpaceNote.Name = "lblDiskSpaceNote"
        Me.lblDiskSpaceNote.Size = New System.Drawing.Size(274, 22)
        Me.lblDiskSpaceNote.TabIndex = 2
        Me.lblDiskSpaceNote.Text = "(Comma-separated list of drive letters, e.g. C, D, E)"
        Me.lblDiskSpaceNote.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.updLogProcessorConcurrency)
        Me.GroupBox2.Controls.Add(Me.Label2)
        Me.GroupBox2.Controls.Add(Me.cboLogProcessorInterval)
        Me.GroupBox2.Controls.Add(Me.Label8)
        Me.GroupBox2.Controls.Add(Me.lblPriority)
        Me.GroupBox2.Controls.Add(Me.cboPriority)
        Me.GroupBox2.Controls.Add(Me.lblMinsPast)
        Me.GroupBox2.Controls.Add(Me.lblStartTime)
        Me.GroupBox2.Location = New System.Drawing.Point(6, 194)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(639, 91)
        Me.GroupBox2.TabIndex = 2
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Log Processor Options"
        '
        'updLogProcessorConcurrency
        '
        Me.updLogProcessorConcurrency.Location = New System.Drawing.Point(390, 44)
        Me.updLogProcessorConcurrency.Maximum = New Decimal(New Integer() {30, 0, 0, 0})
        Me.updLogProcessorConcurrency.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.updLogProcessorConcurrency.Name = "updLogProcessorConcurrency"
        Me.updLogProcessorConcurrency.Size = New System.Drawing.Size(53, 21)
        Me.updLogProcessorConcurrency.TabIndex = 7
        Me.updLogProcessorConcurrency.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(387, 28)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(203, 13)
        Me.Label2.TabIndex = 6
        Me.Label2.Text = "Number of concurrent processors to run:"
        '
        'cboLogProcessorInterval
        '
        Me.cboLogProcessorInterval.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboLogProcessorInterval.FormattingEnabled = True
        Me.cboLogProcessorInterval.Location = New System.Drawing.Point(84, 44)
        Me.cboLogProcessorInterval.Name = "cboLogProcessorInterval"
        Me.cboLogProcessorInterval.Size = New System.Drawing.Size(60, 21)
        Me.cboLogProcessorInterval.TabIndex = 2
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(21, 47)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(57, 13)
        Me.Label8.TabIndex = 1
        Me.Label8.Text = "Run every"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.cboPlaybackPathRoot)
        Me.GroupBox3.Controls.Add(Me.lblPlaybackRootBackslashes)
        Me.GroupBox3.Controls.Add(Me.lblPlaybackRoot)
        Me.GroupBox3.Location = New System.Drawing.Point(6, 100)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(639, 88)
        Me.GroupBox3.TabIndex = 1
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Playback path"
        '
        'cboPlaybackPathRoot
        '
        Me.cboPlaybackPathRoot.FormattingEnabled = True
        Me.cboPlaybackPathRoot.Location = New System.Drawing.Point(45, 41)
        Me.cboPlaybackPathRoot.Name = "cboPlaybackPathRoot"
        Me.cboPlaybackPathRoot.Size = New System.Drawing.Size(318, 21)
        Me.cboPlaybackPathRoot.TabIndex = 2
        '
        'lblPlaybackRootBackslashes
        '
        Me.lblPlaybackRootBackslashes.AutoSize = True
        Me.lblPlaybackRootBackslashes.Location = New System.Drawing.Point(29, 44)
        Me.lblPlaybackRootBackslashes.Name = "lblPlaybackRootBackslashes"
        Me.lblPlaybackRootBackslashes.Size = New System.Drawing.Size(15, 13)
        Me.lblPlaybackRootBackslashes.TabIndex = 1
        Me.lblPlaybackRootBackslashes.Text = "\\"
        '
        'lblPlaybackRoot
        '
        Me.lblPlaybackRoot.AutoSize = True
        Me.lblPlaybackRoot.Location = New System.Drawing.Point(42, 25)
        Me.lblPlaybackRoot.Name = "lblPlaybackRoot"
        Me.lblPlaybackRoot.Size = New System.Drawing.Size(156, 13)
        Me.lblPlaybackRoot.TabIndex = 0
        Me.lblPlaybackRoot.Text = "Root path for Playback access:"
        '
        'fraAutomaticLogon
        '
        Me.fraAutomaticLogon.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraAutomaticLogon.Controls.Add(Me.lblAutoLogonAccount)
        Me.fraAutomaticLogon.Controls.Add(Me.cmdAutoLogonChange)
        Me.fraAutomaticLogon.Controls.Add(Me.lblAutoLogonStatus)
        Me.fraAutomaticLogon.Location = New System.Drawing.Point(6, 6)
        Me.fraAutomaticLogon.Name = "fraAutomaticLogon"
        Me.fraAutomaticLogon.Size = New System.Drawing.Size(639, 88)
        Me.fraAutomaticLogon.TabIndex = 0
        Me.fraAutomaticLogon.TabStop = False
        Me.fraAutomaticLogon.Text = "Automatic Windows Logon"
        '
        'lblAutoLogonAccount
        '
        Me.lblAutoLogonAccount.AutoSize = True
        Me.lblAutoLogonAccount.Location = New System.Drawing.Point(32, 52)
        Me.lblAutoLogonAccount.Name = "lblAutoLogonAccount"
        Me.lblAutoLogonAccount.Size = New System.Drawing.Size(15, 13)
        Me.lblAutoLogonAccount.TabIndex = 1
        Me.lblAutoLogonAccount.Text = "#"
        '
        'cmdAutoLogonChange
        '
        Me.cmdAutoLogonChange.Location = New System.Drawing.Point(288, 47)
        Me.cmdAutoLogonChange.Name = "cmdAutoLogonChange"
        Me.cmdAutoLogonChange.Size = New System.Drawing.Size(75, 23)
        Me.cmdAutoLogonChange.TabIndex = 2
        Me.cmdAutoLogonChange.Text = "Change..."
        Me.cmdAutoLogonChange.UseVisualStyleBackColor = True
        '
        'lblAutoLogonStatus
        '
        Me.lblAutoLogonStatus.AutoSize = True
        Me.lblAutoLogonStatus.Location = New System.Drawing.Point(32, 27)
        Me.lblAutoLogonStatus.Name = "lblAutoLogonStatus"
        Me.lblAutoLogonStatus.Size = New System.Drawing.Size(331, 13)
        Me.lblAutoLogonStatus.TabIndex = 0
        Me.lblAutoLogonStatus.Text = "This computer is not configured to automatically log on to Windows."
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.fraHardwareServers)
        Me.TabPage2.ImageIndex = 2
        Me.TabPage2.Location = New System.Drawing.Point(4, 23)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(651, 382)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Hardware Servers"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'fraHardwareServers
        '
        Me.fraHardwareServers.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraHardwareServers.Controls.Add(Me.lblQueryingServer)
        Me.fraHardwareServers.Controls.Add(Me.cmdTestServers)
        Me.fraHardwareServers.Controls.Add(Me.lblHardwareServers)
        Me.fraHardwareServers.Controls.Add(Me.lvwHardwareServers)
        Me.fraHardwareServers.Controls.Add(Me.cmdEditHardware)
        Me.fraHardwareServers.Controls.Add(Me.cmdAddHardware)
        Me.fraHardwareServers.Controls.Add(Me.cmdRemoveHardware)
        Me.fraHardwareServers.Location = New System.Drawing.Point(6, 6)
        Me.fraHardwareServers.Name = "fraHardwareServers"
        Me.fraHardwareServers.Size = New System.Drawing.Size(639, 371)
        Me.fraHardwareServers.TabIndex = 0
        Me.fraHardwareServers.TabStop = False
        Me.fraHardwareServers.Text = "Servers"
        '
        'lblQueryingServer
        '
        Me.lblQueryingServer.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.lblQueryingServer.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblQueryingServer.Location = New System.Drawing.Point(119, 342)
        Me.lblQueryingServer.Name = "lblQueryingServer"
        Me.lblQueryingServer.Size = New System.Drawing.Size(133, 22)
        Me.lblQueryingServer.TabIndex = 6
        Me.lblQueryingServer.Text = "Querying servers..."
        Me.lblQueryingServer.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblQueryingServer.Visible = False
        '
        'cmdTestServers
        '
        Me.cmdTestServers.Location = New System.Drawing.Point(18, 342)
        Me.cmdTestServers.Name = "cmdTestServers"
        Me.cmdTestServers.Size = New System.Drawing.Size(95, 23)
        Me.cmdTestServers.TabIndex = 5
        Me.cmdTestServers.Text = "Test Servers..."
        Me.cmdTestServers.UseVisualStyleBackColor = True
        '
        'lblHardwareServers
        '
        Me.lblHardwareServers.AutoSize = True
        Me.lblHardwareServers.Location = New System.Drawing.Point(15, 18)
        Me.lblHardwareServers.Name = "lblHardwareServers"
        Me.lblHardwareServers.Size = New System.Drawing.Size(98, 13)
        Me.lblHardwareServers.TabIndex = 0
        Me.lblHardwareServers.Text = "Hardware Servers:"
        '
        'lvwHardwareServers
        '
        Me.lvwHardwareServers.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvwHardwareServers.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader3, Me.ColumnHeader4, Me.ColumnHeader5})
        Me.lvwHardwareServers.FullRowSelect = True
        Me.lvwHardwareServers.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.lvwHardwareServers.HideSelection = False
        Me.lvwHardwareServers.Location = New System.Drawing.Point(18, 34)
        Me.lvwHardwareServers.MultiSelect = False
        Me.lvwHardwareServers.Name = "lvwHardwareServers"
        Me.lvwHardwareServers.Size = New System.Drawing.Size(534, 302)
        Me.lvwHardwareServers.SmallImageList = Me.imgHardware
        Me.lvwHardwareServers.TabIndex = 1
        Me.lvwHardwareServers.UseCompatibleStateImageBehavior = False
        Me.lvwHardwareServers.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Text = "Description"
        Me.ColumnHeader3.Width = 195
        '
        'ColumnHeader4
        '
        Me.ColumnHeader4.Text = "Computer Name / IP Address"
        Me.ColumnHeader4.Width = 196
        '
        'ColumnHeader5
        '
        Me.ColumnHeader5.Text = "Status"
        Me.ColumnHeader5.Width = 115
        '
        'imgHardware
        '
        Me.imgHardware.ImageStream = CType(resources.GetObject("imgHardware.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgHardware.TransparentColor = System.Drawing.Color.Transparent
        Me.imgHardware.Images.SetKeyName(0, "cross16x16-trans.gif")
        Me.imgHardware.Images.SetKeyName(1, "tick16x16-trans.gif")
        Me.imgHardware.Images.SetKeyName(2, "NetworkBad.gif")
        '
        'cmdEditHardware
        '
        Me.cmdEditHardware.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdEditHardware.Location = New System.Drawing.Point(558, 63)
        Me.cmdEditHardware.Name = "cmdEditHardware"
        Me.cmdEditHardware.Size = New System.Drawing.Size(75, 23)
        Me.cmdEditHardware.TabIndex = 3
        Me.cmdEditHardware.Text = "Edit..."
        Me.cmdEditHardware.UseVisualStyleBackColor = True
        '
        'cmdAddHardware
        '
        Me.cmdAddHardware.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdAddHardware.Location = New System.Drawing.Point(558, 34)
        Me.cmdAddHardware.Name = "cmdAddHardware"
        Me.cmdAddHardware.Size = New System.Drawing.Size(75, 23)
        Me.cmdAddHardware.TabIndex = 2
        Me.cmdAddHardware.Text = "Add..."
        Me.cmdAddHardware.UseVisualStyleBackColor = True
        '
        'cmdRemoveHardware
        '
        Me.cmdRemoveHardware.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdRemoveHardware.Location = New System.Drawing.Point(558, 128)
        Me.cmdRemoveHardware.Name = "cmdRemoveHardware"
        Me.cmdRemoveHardware.Size = New System.Drawing.Size(75, 23)
        Me.cmdRemoveHardware.TabIndex = 4
        Me.cmdRemoveHardware.Text = "Remove"
        Me.cmdRemoveHardware.UseVisualStyleBackColor = True
        '
        'TabPage5
        '
        Me.TabPage5.Controls.Add(Me.TabControl1)
        Me.TabPage5.ImageIndex = 0
        Me.TabPage5.Location = New System.Drawing.Point(4, 23)
        Me.TabPage5.Name = "TabPage5"
        Me.TabPage5.Size = New System.Drawing.Size(651, 382)
        Me.TabPage5.TabIndex = 4
        Me.TabPage5.Text = "Email Alerts"
        Me.TabPage5.UseVisualStyleBackColor = True
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage3)
        Me.TabControl1.Controls.Add(Me.TabPage4)
        Me.TabControl1.Controls.Add(Me.TabPage8)
        Me.TabControl1.Location = New System.Drawing.Point(3, 16)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(645, 363)
        Me.TabControl1.TabIndex = 46
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.lblEmailUsername)
        Me.TabPage3.Controls.Add(Me.lblMailServer)
        Me.TabPage3.Controls.Add(Me.chkUseEmailCredentials)
        Me.TabPage3.Controls.Add(Me.lblFromAddress)
        Me.TabPage3.Controls.Add(Me.chkEmailSSL)
        Me.TabPage3.Controls.Add(Me.txtFromEmail)
        Me.TabPage3.Controls.Add(Me.lblEmailPassword)
        Me.TabPage3.Controls.Add(Me.txtMailServer)
        Me.TabPage3.Controls.Add(Me.txtEmailPassword)
        Me.TabPage3.Controls.Add(Me.lblEmailPort)
        Me.TabPage3.Controls.Add(Me.txtEmailUsername)
        Me.TabPage3.Controls.Add(Me.txtEmailPort)
        Me.TabPage3.Controls.Add(Me.cmdSendTestEmail)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage3.Size = New System.Drawing.Size(637, 337)
        Me.TabPage3.TabIndex = 0
        Me.TabPage3.Text = "Mail Server"
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'lblEmailUsername
        '
        Me.lblEmailUsername.AutoSize = True
        Me.lblEmailUsername.Enabled = False
        Me.lblEmailUsername.Location = New System.Drawing.Point(51, 160)
        Me.lblEmailUsername.Name = "lblEmailUsername"
        Me.lblEmailUsername.Size = New System.Drawing.Size(59, 13)
        Me.lblEmailUsername.TabIndex = 7
        Me.lblEmailUsername.Text = "Username:"
        '
        'chkUseEmailCredentials
        '
        Me.chkUseEmailCredentials.AutoSize = True
        Me.chkUseEmailCredentials.Location = New System.Drawing.Point(34, 137)
        Me.chkUseEmailCredentials.Name = "chkUseEmailCredentials"
        Me.chkUseEmailCredentials.Size = New System.Drawing.Size(103, 17)
        Me.chkUseEmailCredentials.TabIndex = 6
        Me.chkUseEmailCredentials.Text = "Use credentials:"
        Me.chkUseEmailCredentials.UseVisualStyleBackColor = True
        '
        'chkEmailSSL
        '
        Me.chkEmailSSL.AutoSize = True
        Me.chkEmailSSL.Location = New System.Drawing.Point(35, 251)
        Me.chkEmailSSL.Name = "chkEmailSSL"
        Me.chkEmailSSL.Size = New System.Drawing.Size(64, 17)
        Me.chkEmailSSL.TabIndex = 11
        Me.chkEmailSSL.Text = "Use SSL"
        Me.chkEmailSSL.UseVisualStyleBackColor = True
        '
        'txtFromEmail
        '
        Me.txtFromEmail.Location = New System.Drawing.Point(33, 102)
        Me.txtFromEmail.Name = "txtFromEmail"
        Me.txtFromEmail.Size = New System.Drawing.Size(333, 21)
        Me.txtFromEmail.TabIndex = 5
        Me.txtFromEmail.TextMode = GaldeLio.USelectTextBox.TextModeEnum.Normal
        '
        'lblEmailPassword
        '
        Me.lblEmailPassword.AutoSize = True
        Me.lblEmailPassword.Enabled = False
        Me.lblEmailPassword.Location = New System.Drawing.Point(49, 201)
        Me.lblEmailPassword.Name = "lblEmailPassword"
        Me.lblEmailPassword.Size = New System.Drawing.Size(57, 13)
        Me.lblEmailPassword.TabIndex = 9
        Me.lblEmailPassword.Text = "Password:"
        '
        'txtMailServer
        '
        Me.txtMailServer.Location = New System.Drawing.Point(35, 41)
        Me.txtMailServer.Name = "txtMailServer"
        Me.txtMailServer.Size = New System.Drawing.Size(331, 21)
        Me.txtMailServer.TabIndex = 1
        Me.txtMailServer.TextMode = GaldeLio.USelectTextBox.TextModeEnum.Normal
        '
        'txtEmailPassword
        '
        Me.txtEmailPassword.Enabled = False
        Me.txtEmailPassword.Location = New System.Drawing.Point(52, 217)
        Me.txtEmailPassword.MaxLength = 100
        Me.txtEmailPassword.Name = "txtEmailPassword"
        Me.txtEmailPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtEmailPassword.Size = New System.Drawing.Size(314, 21)
        Me.txtEmailPassword.TabIndex = 10
        '
        'lblEmailPort
        '
        Me.lblEmailPort.AutoSize = True
        Me.lblEmailPort.Location = New System.Drawing.Point(384, 25)
        Me.lblEmailPort.Name = "lblEmailPort"
        Me.lblEmailPort.Size = New System.Drawing.Size(31, 13)
        Me.lblEmailPort.TabIndex = 2
        Me.lblEmailPort.Text = "Port:"
        '
        'txtEmailUsername
        '
        Me.txtEmailUsername.Enabled = False
        Me.txtEmailUsername.Location = New System.Drawing.Point(52, 176)
        Me.txtEmailUsername.MaxLength = 100
        Me.txtEmailUsername.Name = "txtEmailUsername"
        Me.txtEmailUsername.Size = New System.Drawing.Size(314, 21)
        Me.txtEmailUsername.TabIndex = 8
        '
        'txtEmailPort
        '
        Me.txtEmailPort.Location = New System.Drawing.Point(387, 41)
        Me.txtEmailPort.MaxLength = 5
        Me.txtEmailPort.Name = "txtEmailPort"
        Me.txtEmailPort.Size = New System.Drawing.Size(75, 21)
        Me.txtEmailPort.TabIndex = 3
        Me.txtEmailPort.TextMode = GaldeLio.USelectTextBox.TextModeEnum.Numbers
        '
        'cmdSendTestEmail
        '
        Me.cmdSendTestEmail.Location = New System.Drawing.Point(35, 283)
        Me.cmdSendTestEmail.Name = "cmdSendTestEmail"
        Me.cmdSendTestEmail.Size = New System.Drawing.Size(122, 23)
        Me.cmdSendTestEmail.TabIndex = 12
        Me.cmdSendTestEmail.Text = "Send test Email..."
        Me.cmdSendTestEmail.UseVisualStyleBackColor = True
        '
        'TabPage4
        '
        Me.TabPage4.Controls.Add(Me.lblNotificationsTo)
        Me.TabPage4.Controls.Add(Me.lvwEmails)
        Me.TabPage4.Controls.Add(Me.cmdAddEmail)
        Me.TabPage4.Controls.Add(Me.cmdEditEmail)
        Me.TabPage4.Controls.Add(Me.cmdRemoveEmail)
        Me.TabPage4.Location = New System.Drawing.Point(4, 22)
        Me.TabPage4.Name = "TabPage4"
        Me.TabPage4.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage4.Size = New System.Drawing.Size(637, 337)
        Me.TabPage4.TabIndex = 1
        Me.TabPage4.Text = "Recipients"
        Me.TabPage4.UseVisualStyleBackColor = True
        '
        'cmdAddEmail
        '
        Me.cmdAddEmail.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdAddEmail.Location = New System.Drawing.Point(544, 36)
        Me.cmdAddEmail.Name = "cmdAddEmail"
        Me.cmdAddEmail.Size = New System.Drawing.Size(75, 23)
        Me.cmdAddEmail.TabIndex = 9
        Me.cmdAddEmail.Text = "Add..."
        Me.cmdAddEmail.UseVisualStyleBackColor = True
        '
        'cmdEditEmail
        '
        Me.cmdEditEmail.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdEditEmail.Enabled = False
        Me.cmdEditEmail.Location = New System.Drawing.Point(544, 65)
        Me.cmdEditEmail.Name = "cmdEditEmail"
        Me.cmdEditEmail.Size = New System.Drawing.Size(75, 23)
        Me.cmdEditEmail.TabIndex = 10
        Me.cmdEditEmail.Text = "Edit..."
        Me.cmdEditEmail.UseVisualStyleBackColor = True
        '
        'cmdRemoveEmail
        '
        Me.cmdRemoveEmail.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdRemoveEmail.Enabled = False
        Me.cmdRemoveEmail.Location = New System.Drawing.Point(544, 114)
        Me.cmdRemoveEmail.Name = "cmdRemoveEmail"
        Me.cmdRemoveEmail.Size = New System.Drawing.Size(75, 23)
        Me.cmdRemoveEmail.TabIndex = 11
        Me.cmdRemoveEmail.Text = "Remove"
        Me.cmdRemoveEmail.UseVisualStyleBackColor = True
        '
        'TabPage8
        '
        Me.TabPage8.Controls.Add(Me.chkEmailLateEPG)
        Me.TabPage8.Controls.Add(Me.Label1)
        Me.TabPage8.Controls.Add(Me.chkEmailRecorderFailedToStart)
        Me.TabPage8.Controls.Add(Me.dtLimitLowDiskSpace)
        Me.TabPage8.Controls.Add(Me.dtLimitLowDiskSpaceLogsStopped)
        Me.TabPage8.Controls.Add(Me.dtLimitRecorderFailedToStart)
        Me.TabPage8.Controls.Add(Me.chkLimitLowDiskSpaceLogsStopped)
        Me.TabPage8.Controls.Add(Me.chkLimitRecorderFailedToStart)
        Me.TabPage8.Controls.Add(Me.chkLimitLowDiskSpace)
        Me.TabPage8.Controls.Add(Me.chkEmailLogProcessor)
        Me.TabPage8.Controls.Add(Me.chkEmailDiskSpaceLogsStopped)
        Me.TabPage8.Controls.Add(Me.chkEmailLowDiskSpace)
        Me.TabPage8.Controls.Add(Me.chkEmailRecorderExit)
        Me.TabPage8.Controls.Add(Me.chkEmailShortFile)
        Me.TabPage8.Controls.Add(Me.chkEmailLateDAB)
        Me.TabPage8.Location = New System.Drawing.Point(4, 22)
        Me.TabPage8.Name = "TabPage8"
        Me.TabPage8.Size = New System.Drawing.Size(637, 337)
        Me.TabPage8.TabIndex = 2
        Me.TabPage8.Text = "Preferences"
        Me.TabPage8.UseVisualStyleBackColor = True
        '
        'chkEmailLateEPG
        '
        Me.chkEmailLateEPG.AutoSize = True
        Me.chkEmailLateEPG.Checked = True
        Me.chkEmailLateEPG.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkEmailLateEPG.Location = New System.Drawing.Point(43, 295)
        Me.chkEmailLateEPG.Name = "chkEmailLateEPG"
        Me.chkEmailLateEPG.Size = New System.Drawing.Size(162, 17)
        Me.chkEmailLateEPG.TabIndex = 14
        Me.chkEmailLateEPG.Text = "Late incoming EPG metadata"
        Me.chkEmailLateEPG.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(15, 14)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(131, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Send the following emails:"
        '
        'chkEmailRecorderFailedToStart
        '
        Me.chkEmailRecorderFailedToStart.AutoSize = True
        Me.chkEmailRecorderFailedToStart.Checked = True
        Me.chkEmailRecorderFailedToStart.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkEmailRecorderFailedToStart.Location = New System.Drawing.Point(43, 67)
        Me.chkEmailRecorderFailedToStart.Name = "chkEmailRecorderFailedToStart"
        Me.chkEmailRecorderFailedToStart.Size = New System.Drawing.Size(138, 17)
        Me.chkEmailRecorderFailedToStart.TabIndex = 2
        Me.chkEmailRecorderFailedToStart.Text = "Recorder failed to start"
        Me.chkEmailRecorderFailedToStart.UseVisualStyleBackColor = True
        '
        'dtLimitLowDiskSpace
        '
        Me.dtLimitLowDiskSpace.Format = System.Windows.Forms.DateTimePickerFormat.Time
        Me.dtLimitLowDiskSpace.Location = New System.Drawing.Point(193, 160)
        Me.dtLimitLowDiskSpace.Name = "dtLimitLowDiskSpace"
        Me.dtLimitLowDiskSpace.ShowUpDown = True
        Me.dtLimitLowDiskSpace.Size = New System.Drawing.Size(72, 21)
        Me.dtLimitLowDiskSpace.TabIndex = 8
        Me.dtLimitLowDiskSpace.Value = New Date(2017, 1, 5, 0, 30, 0, 0)
        '
        'dtLimitLowDiskSpaceLogsStopped
        '
        Me.dtLimitLowDiskSpaceLogsStopped.Format = System.Windows.Forms.DateTimePickerFormat.Time
        Me.dtLimitLowDiskSpaceLogsStopped.Location = New System.Drawing.Point(193, 208)
        Me.dtLimitLowDiskSpaceLogsStopped.Name = "dtLimitLowDiskSpaceLogsStopped"
        Me.dtLimitLowDiskSpaceLogsStopped.ShowUpDown = True
        Me.dtLimitLowDiskSpaceLogsStopped.Size = New System.Drawing.Size(72, 21)
        Me.dtLimitLowDiskSpaceLogsStopped.TabIndex = 11
        Me.dtLimitLowDiskSpaceLogsStopped.Value = New Date(2017, 1, 5, 0, 15, 0, 0)
        '
        'dtLimitRecorderFailedToStart
        '
        Me.dtLimitRecorderFailedToStart.Format = System.Windows.Forms.DateTimePickerFormat.Time
        Me.dtLimitRecorderFailedToStart.Location = New System.Drawing.Point(193, 85)
        Me.dtLimitRecorderFailedToStart.Name = "dtLimitRecorderFailedToStart"
        Me.dtLimitRecorderFailedToStart.ShowUpDown = True
        Me.dtLimitRecorderFailedToStart.Size = New System.Drawing.Size(72, 21)
        Me.dtLimitRecorderFailedToStart.TabIndex = 4
        Me.dtLimitRecorderFailedToStart.Value = New Date(2017, 1, 5, 0, 15, 0, 0)
        '
        'chkLimitLowDiskSpaceLogsStopped
        '
        Me.chkLimitLowDiskSpaceLogsStopped.AutoSize = True
        Me.chkLimitLowDiskSpaceLogsStopped.Checked = True
        Me.chkLimitLowDiskSpaceLogsStopped.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkLimitLowDiskSpaceLogsStopped.Location = New System.Drawing.Point(70, 211)
        Me.chkLimitLowDiskSpaceLogsStopped.Name = "chkLimitLowDiskSpaceLogsStopped"
        Me.chkLimitLowDiskSpaceLogsStopped.Size = New System.Drawing.Size(124, 17)
        Me.chkLimitLowDiskSpaceLogsStopped.TabIndex = 10
        Me.chkLimitLowDiskSpaceLogsStopped.Text = "Limit Emails to 1 per:"
        Me.chkLimitLowDiskSpaceLogsStopped.UseVisualStyleBackColor = True
        '
        'chkLimitRecorderFailedToStart
        '
        Me.chkLimitRecorderFailedToStart.AutoSize = True
        Me.chkLimitRecorderFailedToStart.Checked = True
        Me.chkLimitRecorderFailedToStart.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkLimitRecorderFailedToStart.Location = New System.Drawing.Point(70, 88)
        Me.chkLimitRecorderFailedToStart.Name = "chkLimitRecorderFailedToStart"
        Me.chkLimitRecorderFailedToStart.Size = New System.Drawing.Size(124, 17)
        Me.chkLimitRecorderFailedToStart.TabIndex = 3
        Me.chkLimitRecorderFailedToStart.Text = "Limit Emails to 1 per:"
        Me.chkLimitRecorderFailedToStart.UseVisualStyleBackColor = True
        '
        'chkLimitLowDiskSpace
        '
        Me.chkLimitLowDiskSpace.AutoSize = True
        Me.chkLimitLowDiskSpace.Checked = True
        Me.chkLimitLowDiskSpace.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkLimitLowDiskSpace.Location = New System.Drawing.Point(70, 163)
        Me.chkLimitLowDiskSpace.Name = "chkLimitLowDiskSpace"
        Me.chkLimitLowDiskSpace.Size = New System.Drawing.Size(124, 17)
        Me.chkLimitLowDiskSpace.TabIndex = 7
        Me.chkLimitLowDiskSpace.Text = "Limit Emails to 1 per:"
        Me.chkLimitLowDiskSpace.UseVisualStyleBackColor = True
        '
        'chkEmailLogProcessor
        '
        Me.chkEmailLogProcessor.AutoSize = True
        Me.chkEmailLogProcessor.Checked = True
        Me.chkEmailLogProcessor.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkEmailLogProcessor.Location = New System.Drawing.Point(43, 245)
        Me.chkEmailLogProcessor.Name = "chkEmailLogProcessor"
        Me.chkEmailLogProcessor.Size = New System.Drawing.Size(125, 17)
        Me.chkEmailLogProcessor.TabIndex = 12
        Me.chkEmailLogProcessor.Text = "Log Processor errors"
        Me.chkEmailLogProcessor.UseVisualStyleBackColor = True
        '
        'chkEmailDiskSpaceLogsStopped
        '
        Me.chkEmailDiskSpaceLogsStopped.AutoSize = True
        Me.chkEmailDiskSpaceLogsStopped.Checked = True
        Me.chkEmailDiskSpaceLogsStopped.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkEmailDiskSpaceLogsStopped.Location = New System.Drawing.Point(43, 190)
        Me.chkEmailDiskSpaceLogsStopped.Name = "chkEmailDiskSpaceLogsStopped"
        Me.chkEmailDiskSpaceLogsStopped.Size = New System.Drawing.Size(183, 17)
        Me.chkEmailDiskSpaceLogsStopped.TabIndex = 9
        Me.chkEmailDiskSpaceLogsStopped.Text = "Low disk space - logging stopped"
        Me.chkEmailDiskSpaceLogsStopped.UseVisualStyleBackColor = True
        '
        'chkEmailLowDiskSpace
        '
        Me.chkEmailLowDiskSpace.AutoSize = True
        Me.chkEmailLowDiskSpace.Checked = True
        Me.chkEmailLowDiskSpace.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkEmailLowDiskSpace.Location = New System.Drawing.Point(43, 141)
        Me.chkEmailLowDiskSpace.Name = "chkEmailLowDiskSpace"
        Me.chkEmailLowDiskSpace.Size = New System.Drawing.Size(159, 17)
        Me.chkEmailLowDiskSpace.TabIndex = 6
        Me.chkEmailLowDiskSpace.Text = "Low disk space - still logging"
        Me.chkEmailLowDiskSpace.UseVisualStyleBackColor = True
        '
        'chkEmailRecorderExit
        '
        Me.chkEmailRecorderExit.AutoSize = True
        Me.chkEmailRecorderExit.Checked = True
        Me.chkEmailRecorderExit.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkEmailRecorderExit.Location = New System.Drawing.Point(43, 115)
        Me.chkEmailRecorderExit.Name = "chkEmailRecorderExit"
        Me.chkEmailRecorderExit.Size = New System.Drawing.Size(180, 17)
        Me.chkEmailRecorderExit.TabIndex = 5
        Me.chkEmailRecorderExit.Text = "Recorder stopped unexpectedly"
        Me.chkEmailRecorderExit.UseVisualStyleBackColor = True
        '
        'chkEmailShortFile
        '
        Me.chkEmailShortFile.AutoSize = True
        Me.chkEmailShortFile.Checked = True
        Me.chkEmailShortFile.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkEmailShortFile.Location = New System.Drawing.Point(43, 42)
        Me.chkEmailShortFile.Name = "chkEmailShortFile"
        Me.chkEmailShortFile.Size = New System.Drawing.Size(115, 17)
        Me.chkEmailShortFile.TabIndex = 1
        Me.chkEmailShortFile.Text = "Short file recorded"
        Me.chkEmailShortFile.UseVisualStyleBackColor = True
        '
        'chkEmailLateDAB
        '
        Me.chkEmailLateDAB.AutoSize = True
        Me.chkEmailLateDAB.Checked = True
        Me.chkEmailLateDAB.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkEmailLateDAB.Location = New System.Drawing.Point(43, 270)
        Me.chkEmailLateDAB.Name = "chkEmailLateDAB"
        Me.chkEmailLateDAB.Size = New System.Drawing.Size(163, 17)
        Me.chkEmailLateDAB.TabIndex = 13
        Me.chkEmailLateDAB.Text = "Late incoming DAB metadata"
        Me.chkEmailLateDAB.UseVisualStyleBackColor = True
        '
        'lblBannerText
        '
        Me.lblBannerText.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblBannerText.AutoEllipsis = True
        Me.lblBannerText.BackColor = System.Drawing.Color.Black
        Me.lblBannerText.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblBannerText.ForeColor = System.Drawing.Color.White
        Me.lblBannerText.Location = New System.Drawing.Point(0, 0)
        Me.lblBannerText.Name = "lblBannerText"
        Me.lblBannerText.Padding = New System.Windows.Forms.Padding(2, 0, 0, 0)
        Me.lblBannerText.Size = New System.Drawing.Size(683, 40)
        Me.lblBannerText.TabIndex = 0
        Me.lblBannerText.Text = "Application Options"
        Me.lblBannerText.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblBannerText.UseMnemonic = False
        '
        'frmOptions
        '
        Me.AcceptButton = Me.cmdOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(683, 509)
        Me.Controls.Add(Me.lblBannerText)
        Me.Controls.Add(Me.tabMain)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdApply)
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmOptions"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Options"
        Me.tabMain.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        CType(Me.updLogProcessorConcurrency, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.fraAutomaticLogon.ResumeLayout(False)
        Me.fraAutomaticLogon.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.fraHardwareServers.ResumeLayout(False)
        Me.fraHardwareServers.PerformLayout()
        Me.TabPage5.ResumeLayout(False)
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage3.ResumeLayout(False)
        Me.TabPage3.PerformLayout()
        Me.TabPage4.ResumeLayout(False)
        Me.TabPage4.PerformLayout()
        Me.TabPage8.ResumeLayout(False)
        Me.TabPage8.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
	Friend WithEvents cmdApply As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents imgTreeIcons As System.Windows.Forms.ImageList
	Friend WithEvents lblPriority As System.Windows.Forms.Label
	Friend WithEvents cboPriority As System.Windows.Forms.ComboBox
    Friend WithEvents lblMinsPast As System.Windows.Forms.Label
	Friend WithEvents lblStartTime As System.Windows.Forms.Label
	Friend WithEvents lblNotificationsTo As System.Windows.Forms.Label
	Friend WithEvents lvwEmails As System.Windows.Forms.ListView
	Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents ColumnHeader2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents lblFromAddress As System.Windows.Forms.Label
    Friend WithEvents lblMailServer As System.Windows.Forms.Label
    Friend WithEvents txtFromEmail As GaldeLio.USelectTextBox
    Friend WithEvents txtMailServer As GaldeLio.USelectTextBox
    Friend WithEvents tabMain As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
	Friend WithEvents TabPage5 As System.Windows.Forms.TabPage
	Friend WithEvents cmdRemoveEmail As System.Windows.Forms.Button
	Friend WithEvents cmdEditEmail As System.Windows.Forms.Button
	Friend WithEvents cmdAddEmail As System.Windows.Forms.Button
	Friend WithEvents fraHardwareServers As System.Windows.Forms.GroupBox
	Friend WithEvents lblHardwareServers As System.Windows.Forms.Label
	Friend WithEvents lvwHardwareServers As System.Windows.Forms.ListView
    Friend WithEvents cmdEditHardware As System.Windows.Forms.Button
    Friend WithEvents cmdAddHardware As System.Windows.Forms.Button
    Friend WithEvents cmdRemoveHardware As System.Windows.Forms.Button
    Friend WithEvents ColumnHeader3 As System.Windows.Forms.ColumnHeader
	Friend WithEvents lblDiskSpaceNote As System.Windows.Forms.Label
	Friend WithEvents lblDisks As System.Windows.Forms.Label
	Friend WithEvents lblDiskSpaceGb As System.Windows.Forms.Label
	Friend WithEvents lblDiskSpaceThreshold As System.Windows.Forms.Label
	Friend WithEvents ColumnHeader4 As System.Windows.Forms.ColumnHeader
	Friend WithEvents fraAutomaticLogon As System.Windows.Forms.GroupBox
	Friend WithEvents cboLogProcessorInterval As System.Windows.Forms.ComboBox
	Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents txtDiskSizeThreshold As GaldeLio.USelectTextBox
    Friend WithEvents txtDisks As GaldeLio.USelectTextBox
    Friend WithEvents lblBannerText As System.Windows.Forms.Label
    Friend WithEvents cmdAutoLogonChange As System.Windows.Forms.Button
    Friend WithEvents lblAutoLogonStatus As System.Windows.Forms.Label
    Friend WithEvents lblAutoLogonAccount As System.Windows.Forms.Label
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents lblEmailPort As System.Windows.Forms.Label
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents lblPlaybackRootBackslashes As System.Windows.Forms.Label
    Friend WithEvents lblPlaybackRoot As System.Windows.Forms.Label
    Friend WithEvents cboPlaybackPathRoot As System.Windows.Forms.ComboBox
    Friend WithEvents cmdTestServers As System.Windows.Forms.Button
    Friend WithEvents ColumnHeader5 As System.Windows.Forms.ColumnHeader
    Friend WithEvents imgHardware As System.Windows.Forms.ImageList
    Friend WithEvents lblQueryingServer As System.Windows.Forms.Label
    Friend WithEvents txtEmailPort As GaldeLio.USelectTextBox
    Friend WithEvents cmdSendTestEmail As Button
    Friend WithEvents chkUseEmailCredentials As CheckBox
    Friend WithEvents chkEmailSSL As CheckBox
    Friend WithEvents lblEmailPassword As Label
    Friend WithEvents txtEmailPassword As TextBox
    Friend WithEvents txtEmailUsername As TextBox
    Friend WithEvents lblEmailUsername As Label
    Friend WithEvents TabControl1 As TabControl
    Friend WithEvents TabPage3 As TabPage
    Friend WithEvents TabPage4 As TabPage
    Friend WithEvents TabPage8 As TabPage
    Friend WithEvents chkEmailLowDiskSpace As CheckBox
    Friend WithEvents chkEmailRecorderExit As CheckBox
    Friend WithEvents chkEmailShortFile As CheckBox
    Friend WithEvents chkEmailLateDAB As CheckBox
    Friend WithEvents chkEmailDiskSpaceLogsStopped As CheckBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents chkEmailLogProcessor As System.Windows.Forms.CheckBox
    Friend WithEvents dtLimitLowDiskSpace As System.Windows.Forms.DateTimePicker
    Friend WithEvents dtLimitLowDiskSpaceLogsStopped As System.Windows.Forms.DateTimePicker
    Friend WithEvents dtLimitRecorderFailedToStart As System.Windows.Forms.DateTimePicker
    Friend WithEvents chkLimitLowDiskSpaceLogsStopped As System.Windows.Forms.CheckBox
    Friend WithEvents chkLimitRecorderFailedToStart As System.Windows.Forms.CheckBox
    Friend WithEvents chkLimitLowDiskSpace As System.Windows.Forms.CheckBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents chkEmailRecorderFailedToStart As System.Windows.Forms.CheckBox
    Friend WithEvents chkEmailLateEPG As System.Windows.Forms.CheckBox
    Friend WithEvents updLogProcessorConcurrency As NumericUpDown
    Friend WithEvents Label2 As Label
End Class
