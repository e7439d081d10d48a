<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.mnuMain = New System.Windows.Forms.MenuStrip()
        Me.mnuFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuNewLog = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRemoveLog = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFileSeparator = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTools = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuOptions = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuService = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuChangePassword = New System.Windows.Forms.ToolStripMenuItem()
        Me.ctlOverview = New System.Windows.Forms.FlowLayoutPanel()
        Me.pnlLogs = New System.Windows.Forms.FlowLayoutPanel()
        Me.stsMain = New System.Windows.Forms.StatusStrip()
        Me.lblLicense = New System.Windows.Forms.ToolStripStatusLabel()
        Me.picBannerGreen = New System.Windows.Forms.PictureBox()
        Me.picBannerRed = New System.Windows.Forms.PictureBox()
        Me.picBannerGrey = New System.Windows.Forms.PictureBox()
        Me.imgVUMeter = New System.Windows.Forms.ImageList(Me.components)
        Me.imgHardwareList = New System.Windows.Forms.ImageList(Me.components)
        Me.mnuMain.SuspendLayout()
        Me.stsMain.SuspendLayout()
        CType(Me.picBannerGreen, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picBannerRed, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picBannerGrey, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'mnuMain
        '
        Me.mnuMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFile, Me.mnuTools})
        Me.mnuMain.Location = New System.Drawing.Point(0, 0)
        Me.mnuMain.Name = "mnuMain"
        Me.mnuMain.Size = New System.Drawing.Size(824, 24)
        Me.mnuMain.TabIndex = 0
        '
        'mnuFile
        '
        Me.mnuFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuNewLog, Me.mnuRemoveLog, Me.mnuFileSeparator, Me.mnuExit})
        Me.mnuFile.Name = "mnuFile"
        Me.mnuFile.Size = New System.Drawing.Size(37, 20)
        Me.mnuFile.Text = "&File"
        '
        'mnuNewLog
        '
        Me.mnuNewLog.Name = "mnuNewLog"
        Me.mnuNewLog.Size = New System.Drawing.Size(160, 22)
        Me.mnuNewLog.Text = "&New Log..."
        '
        'mnuRemoveLog
        '
        Me.mnuRemoveLog.Name = "mnuRemoveLog"
        Me.mnuRemoveLog.Size = New System.Drawing.Size(160, 22)
        Me.mnuRemoveLog.Text = "&Remove Log..."
        '
        'mnuFileSeparator
        '
        Me.mnuFileSeparator.Name = "mnuFileSeparator"
        Me.mnuFileSeparator.Size = New System.Drawing.Size(157, 6)
        '
        'mnuExit
        '
        Me.mnuExit.Name = "mnuExit"
        Me.mnuExit.Size = New System.Drawing.Size(160, 22)
        Me.mnuExit.Text = "E&xit"
        '
        'mnuTools
        '
        Me.mnuTools.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuOptions, Me.mnuService, Me.mnuChangePassword})
        Me.mnuTools.Name = "mnuTools"
        Me.mnuTools.Size = New System.Drawing.Size(46, 20)
        Me.mnuTools.Text = "&Tools"
        '
        'mnuOptions
        '
        Me.mnuOptions.Name = "mnuOptions"
        Me.mnuOptions.Size = New System.Drawing.Size(180, 22)
        Me.mnuOptions.Text = "&Options..."
        '
        'mnuService
        '
        Me.mnuService.Name = "mnuService"
        Me.mnuService.Size = New System.Drawing.Size(180, 22)
        Me.mnuService.Text = "&Service..."
        '
        'mnuChangePassword
        '
        Me.mnuChangePassword.Name = "mnuChangePassword"
        Me.mnuChangePassword.Size = New System.Drawing.Size(180, 22)
        Me.mnuChangePassword.Text = "Change &Password..."
        '
        'ctlOverview
        '
        Me.ctlOverview.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.ctlOverview.Dock = System.Windows.Forms.DockStyle.Top
        Me.ctlOverview.Location = New System.Drawing.Point(0, 24)
        Me.ctlOverview.Name = "ctlOverview"
        Me.ctlOverview.Padding = New System.Windows.Forms.Padding(2)
        Me.ctlOverview.Size = New System.Drawing.Size(824, 30)
        Me.ctlOverview.TabIndex = 1
        '
        'pnlLogs
        '
        Me.pnlLogs.AutoScroll = True
        Me.pnlLogs.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlLogs.FlowDirection = System.Windows.Forms.FlowDirection.TopDown
        Me.pnlLogs.Location = New System.Drawing.Point(0, 54)
        Me.pnlLogs.Name = "pnlLogs"
        Me.pnlLogs.Size = New System.Drawing.Size(824, 585)
        Me.pnlLogs.TabIndex = 2
        Me.pnlLogs.WrapContents = False
        '
        'stsMain
        '
        Me.stsMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblLicense})
        Me.stsMain.Location = New System.Drawing.Point(0, 639)
        Me.stsMain.Name = "stsMain"
        Me.stsMain.Size = New System.Drawing.Size(824, 22)
        Me.stsMain.TabIndex = 3
        '
        'lblLicense
        '
        Me.lblLicense.Name = "lblLicense"
        Me.lblLicense.Size = New System.Drawing.Size(0, 17)
        '
        'picBannerGreen
        '
        Me.picBannerGreen.Image = CType(resources.GetObject("picBannerGreen.Image"), System.Drawing.Image)
        Me.picBannerGreen.Location = New System.Drawing.Point(0, 0)
        Me.picBannerGreen.Name = "picBannerGreen"
        Me.picBannerGreen.Size = New System.Drawing.Size(800, 32)
        Me.picBannerGreen.TabIndex = 4
        Me.picBannerGreen.TabStop = False
        Me.picBannerGreen.Visible = False
        '
        'picBannerRed
        '
        Me.picBannerRed.Image = CType(resources.GetObject("picBannerRed.Image"), System.Drawing.Image)
        Me.picBannerRed.Location = New System.Drawing.Point(0, 0)
        Me.picBannerRed.Name = "picBannerRed"
        Me.picBannerRed.Size = New System.Drawing.Size(800, 32)
        Me.picBannerRed.TabIndex = 5
        Me.picBannerRed.TabStop = False
        Me.picBannerRed.Visible = False
        '
        'picBannerGrey
        '
        Me.picBannerGrey.Image = CType(resources.GetObject("picBannerGrey.Image"), System.Drawing.Image)
        Me.picBannerGrey.Location = New System.Drawing.Point(0, 0)
        Me.picBannerGrey.Name = "picBannerGrey"
        Me.picBannerGrey.Size = New System.Drawing.Size(800, 32)
        Me.picBannerGrey.TabIndex = 6
        Me.picBannerGrey.TabStop = False
        Me.picBannerGrey.Visible = False
        '
        'imgVUMeter
        '
        Me.imgVUMeter.TransparentColor = System.Drawing.Color.Transparent
        Me.imgVUMeter.Images.Add("VUMeter.png", CType(resources.GetObject("imgVUMeter.Image"), System.Drawing.Image))
        '
        'imgHardwareList
        '
        Me.imgHardwareList.ImageStream = CType(resources.GetObject("imgHardwareList.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgHardwareList.TransparentColor = System.Drawing.Color.Transparent
        Me.imgHardwareList.Images.SetKeyName(0, "HardwareListOn.png")
        Me.imgHardwareList.Images.SetKeyName(1, "HardwareListOff.png")
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(824, 661)
        Me.Controls.Add(Me.pnlLogs)
        Me.Controls.Add(Me.ctlOverview)
        Me.Controls.Add(Me.stsMain)
        Me.Controls.Add(Me.mnuMain)
        Me.Controls.Add(Me.picBannerGreen)
        Me.Controls.Add(Me.picBannerRed)
        Me.Controls.Add(Me.picBannerGrey)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.mnuMain
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Myriad Logging Recorder v5"
        Me.mnuMain.ResumeLayout(False)
        Me.mnuMain.PerformLayout()
        Me.stsMain.ResumeLayout(False)
        Me.stsMain.PerformLayout()
        CType(Me.picBannerGreen, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picBannerRed, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picBannerGrey, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents mnuMain As System.Windows.Forms.MenuStrip
    Friend WithEvents mnuFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuNewLog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRemoveLog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFileSeparator As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuTools As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOptions As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuService As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuChangePassword As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ctlOverview As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents pnlLogs As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents stsMain As System.Windows.Forms.StatusStrip
    Friend WithEvents lblLicense As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents picBannerGreen As System.Windows.Forms.PictureBox
    Friend WithEvents picBannerRed As System.Windows.Forms.PictureBox
    Friend WithEvents picBannerGrey As System.Windows.Forms.PictureBox
    Friend WithEvents imgVUMeter As System.Windows.Forms.ImageList
    Friend WithEvents imgHardwareList As System.Windows.Forms.ImageList
End Class
