<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UUIStream
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If

            If disposing Then
                mLogStateFont?.Dispose()
                mMessagesTimer?.Dispose()
                mfrmExtendedInfo?.Dispose()
                mfrmMessages?.Dispose()
                mConnectToServiceTimer?.Dispose()
                _InstanceUdpClient?.Dispose()
                DirectCast(mChannelFactory, IDisposable)?.Dispose()
                ' Mono's channel proxy sends Dispose to the service as a call, which waits until it
                ' times out, so the channel is released with Abort.
                mServiceComm?.Abort()
                mServiceController?.Dispose()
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
        components = New ComponentModel.Container()
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(UUIStream))
        lblMetadataCap = New Label()
        lblDriveSpaceCap = New Label()
        lblPath = New Label()
        lblSource = New Label()
        lblDestinationCap = New Label()
        lblSourceCap = New Label()
        tmrDriveSpace = New Timer(components)
        cmsMain = New ContextMenuStrip(components)
        mnuContextCopy = New ToolStripMenuItem()
        mnuContextOpenInExplorer = New ToolStripMenuItem()
        tipMain = New ToolTip(components)
        cmdInfo = New Button()
        cmdSettings = New Button()
        cmdStart = New Button()
        cmdStop = New Button()
        imgStatusIcons = New ImageList(components)
        lblServiceConnectionCap = New Label()
        pnlServiceConnection = New Panel()
        lblMetadata = New Label()
        lvwHardware = New ListView()
        imgMessages = New ImageList(components)
        tvwInMessages = New TreeView()
        ctlDriveSpace = New UStreamDiskSpace()
        pnlHeader = New UStreamBanner()
        pnlStatus = New Panel()
        lblTotalDiskSpaceUsed = New Label()
        ctlPeakLeft = New MLRecorderPeakBar()
        ctlPeakRight = New MLRecorderPeakBar()
        cmsMain.SuspendLayout()
        pnlHeader.SuspendLayout()
        SuspendLayout()
        ' 
        ' lblMetadataCap
        ' 
        lblMetadataCap.AutoSize = True
        lblMetadataCap.Font = New Font("Tahoma", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        lblMetadataCap.ForeColor = Color.Black
        lblMetadataCap.Location = New Point(5, 74)
        lblMetadataCap.Name = "lblMetadataCap"
        lblMetadataCap.Size = New Size(65, 13)
        lblMetadataCap.TabIndex = 1
        lblMetadataCap.Text = "METADATA:"
        lblMetadataCap.TextAlign = ContentAlignment.MiddleLeft
        lblMetadataCap.UseMnemonic = False
        ' 
        ' lblDriveSpaceCap
        ' 
        lblDriveSpaceCap.AutoSize = True
        lblDriveSpaceCap.Font = New Font("Tahoma", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        lblDriveSpaceCap.Location = New Point(5, 89)
        lblDriveSpaceCap.Name = "lblDriveSpaceCap"
        lblDriveSpaceCap.Size = New Size(111, 13)
        lblDriveSpaceCap.TabIndex = 7
        lblDriveSpaceCap.Text = "DISK SPACE NEEDED:"
        lblDriveSpaceCap.UseMnemonic = False
        ' 
        ' lblPath
        ' 
        lblPath.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblPath.AutoEllipsis = True
        lblPath.Font = New Font("Tahoma", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        lblPath.ForeColor = Color.Black
        lblPath.Location = New Point(123, 59)
        lblPath.Name = "lblPath"
        lblPath.Size = New Size(459, 13)
        lblPath.TabIndex = 6
        lblPath.Text = "#"
        lblPath.UseMnemonic = False
        ' 
        ' lblSource
        ' 
        lblSource.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblSource.AutoEllipsis = True
        lblSource.Font = New Font("Tahoma", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        lblSource.ForeColor = Color.Black
        lblSource.Location = New Point(123, 44)
        lblSource.Name = "lblSource"
        lblSource.Size = New Size(384, 13)
        lblSource.TabIndex = 4
        lblSource.Text = "#"
        lblSource.TextAlign = ContentAlignment.MiddleLeft
        lblSource.UseMnemonic = False
        ' 
        ' lblDestinationCap
        ' 
        lblDestinationCap.AutoSize = True
        lblDestinationCap.Font = New Font("Tahoma", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        lblDestinationCap.Location = New Point(5, 59)
        lblDestinationCap.Name = "lblDestinationCap"
        lblDestinationCap.Size = New Size(79, 13)
        lblDestinationCap.TabIndex = 5
        lblDestinationCap.Text = "DESTINATION:"
        lblDestinationCap.UseMnemonic = False
        ' 
        ' lblSourceCap
        ' 
        lblSourceCap.AutoSize = True
        lblSourceCap.Font = New Font("Tahoma", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        lblSourceCap.Location = New Point(5, 44)
        lblSourceCap.Name = "lblSourceCap"
        lblSourceCap.Size = New Size(52, 13)
        lblSourceCap.TabIndex = 3
        lblSourceCap.Text = "SOURCE:"
        lblSourceCap.UseMnemonic = False
        ' 
        ' tmrDriveSpace
        ' 
        tmrDriveSpace.Enabled = True
        tmrDriveSpace.Interval = 10000
        ' 
        ' cmsMain
        ' 
        cmsMain.Items.AddRange(New ToolStripItem() {mnuContextCopy, mnuContextOpenInExplorer})
        cmsMain.Name = "cmsMain"
        cmsMain.RenderMode = ToolStripRenderMode.Professional
        cmsMain.Size = New Size(162, 48)
        ' 
        ' mnuContextCopy
        ' 
        mnuContextCopy.Name = "mnuContextCopy"
        mnuContextCopy.Size = New Size(161, 22)
        mnuContextCopy.Text = "Copy"
        ' 
        ' mnuContextOpenInExplorer
        ' 
        mnuContextOpenInExplorer.Name = "mnuContextOpenInExplorer"
        mnuContextOpenInExplorer.Size = New Size(161, 22)
        mnuContextOpenInExplorer.Text = "Open in Explorer"
        ' 
        ' cmdInfo
        ' 
        cmdInfo.BackgroundImage = CType(resources.GetObject("cmdInfo.BackgroundImage"), Image)
        cmdInfo.BackgroundImageLayout = ImageLayout.None
        cmdInfo.Location = New Point(681, 4)
        cmdInfo.Name = "cmdInfo"
        cmdInfo.Size = New Size(24, 24)
        cmdInfo.TabIndex = 5
        tipMain.SetToolTip(cmdInfo, "Extended Information")
        cmdInfo.UseVisualStyleBackColor = True
        cmdInfo.Visible = False
        ' 
        ' cmdSettings
        ' 
        cmdSettings.BackgroundImage = CType(resources.GetObject("cmdSettings.BackgroundImage"), Image)
        cmdSettings.BackgroundImageLayout = ImageLayout.None
        cmdSettings.Location = New Point(771, 4)
        cmdSettings.Name = "cmdSettings"
        cmdSettings.Size = New Size(24, 24)
        cmdSettings.TabIndex = 8
        tipMain.SetToolTip(cmdSettings, "Configuration")
        cmdSettings.UseVisualStyleBackColor = True
        ' 
        ' cmdStart
        ' 
        cmdStart.BackgroundImage = CType(resources.GetObject("cmdStart.BackgroundImage"), Image)
        cmdStart.BackgroundImageLayout = ImageLayout.None
        cmdStart.Location = New Point(711, 4)
        cmdStart.Name = "cmdStart"
        cmdStart.Size = New Size(24, 24)
        cmdStart.TabIndex = 6
        tipMain.SetToolTip(cmdStart, "Start Recording")
        cmdStart.UseVisualStyleBackColor = True
        cmdStart.Visible = False
        ' 
        ' cmdStop
        ' 
        cmdStop.BackgroundImage = CType(resources.GetObject("cmdStop.BackgroundImage"), Image)
        cmdStop.BackgroundImageLayout = ImageLayout.None
        cmdStop.Location = New Point(741, 4)
        cmdStop.Name = "cmdStop"
        cmdStop.Size = New Size(24, 24)
        cmdStop.TabIndex = 7
        tipMain.SetToolTip(cmdStop, "Stop Recording")
        cmdStop.UseVisualStyleBackColor = True
        cmdStop.Visible = False
        ' 
        ' imgStatusIcons
        ' 
        imgStatusIcons.ImageStream = CType(resources.GetObject("imgStatusIcons.ImageStream"), ImageListStreamer)
        imgStatusIcons.TransparentColor = Color.Transparent
        imgStatusIcons.Images.SetKeyName(0, "tick24x24trans.gif")
        imgStatusIcons.Images.SetKeyName(1, "cross24x24trans.gif")
        imgStatusIcons.Images.SetKeyName(2, "question24x24trans copy.gif")
        ' 
        ' lblServiceConnectionCap
        ' 
        lblServiceConnectionCap.AutoSize = True
        lblServiceConnectionCap.Location = New Point(513, 44)
        lblServiceConnectionCap.Name = "lblServiceConnectionCap"
        lblServiceConnectionCap.Size = New Size(53, 13)
        lblServiceConnectionCap.TabIndex = 9
        lblServiceConnectionCap.Text = "SERVICE:"
        lblServiceConnectionCap.UseMnemonic = False
        ' 
        ' pnlServiceConnection
        ' 
        pnlServiceConnection.BackColor = Color.FromArgb(CByte(224), CByte(224), CByte(224))
        pnlServiceConnection.BorderStyle = BorderStyle.FixedSingle
        pnlServiceConnection.Location = New Point(572, 46)
        pnlServiceConnection.Name = "pnlServiceConnection"
        pnlServiceConnection.Size = New Size(10, 10)
        pnlServiceConnection.TabIndex = 10
        ' 
        ' lblMetadata
        ' 
        lblMetadata.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblMetadata.AutoEllipsis = True
        lblMetadata.BackColor = Color.FromArgb(CByte(0), CByte(224), CByte(224), CByte(224))
        lblMetadata.Location = New Point(123, 74)
        lblMetadata.Name = "lblMetadata"
        lblMetadata.Size = New Size(459, 13)
        lblMetadata.TabIndex = 2
        lblMetadata.Text = "#"
        lblMetadata.UseMnemonic = False
        ' 
        ' lvwHardware
        ' 
        lvwHardware.BackColor = Color.White
        lvwHardware.BackgroundImage = CType(resources.GetObject("lvwHardware.BackgroundImage"), Image)
        lvwHardware.FullRowSelect = True
        lvwHardware.HeaderStyle = ColumnHeaderStyle.Nonclickable
        lvwHardware.Location = New Point(588, 44)
        lvwHardware.Name = "lvwHardware"
        lvwHardware.Size = New Size(179, 242)
        lvwHardware.TabIndex = 14
        lvwHardware.UseCompatibleStateImageBehavior = False
        lvwHardware.View = View.List
        ' 
        ' imgMessages
        ' 
        imgMessages.ImageStream = CType(resources.GetObject("imgMessages.ImageStream"), ImageListStreamer)
        imgMessages.TransparentColor = Color.Transparent
        imgMessages.Images.SetKeyName(0, "cross16x16-trans.gif")
        imgMessages.Images.SetKeyName(1, "waveIcon.gif")
        ' 
        ' tvwInMessages
        ' 
        tvwInMessages.Font = New Font("Courier New", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        tvwInMessages.FullRowSelect = True
        tvwInMessages.HideSelection = False
        tvwInMessages.ImageIndex = 0
        tvwInMessages.ImageList = imgMessages
        tvwInMessages.Location = New Point(8, 106)
        tvwInMessages.Name = "tvwInMessages"
        tvwInMessages.SelectedImageIndex = 0
        tvwInMessages.ShowLines = False
        tvwInMessages.ShowPlusMinus = False
        tvwInMessages.ShowRootLines = False
        tvwInMessages.Size = New Size(574, 180)
        tvwInMessages.StateImageList = imgMessages
        tvwInMessages.TabIndex = 13
        ' 
        ' ctlDriveSpace
        ' 
        ctlDriveSpace.BackColor = Color.White
        ctlDriveSpace.BorderStyle = BorderStyle.FixedSingle
        ctlDriveSpace.Font = New Font("Tahoma", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        ctlDriveSpace.Location = New Point(126, 90)
        ctlDriveSpace.Name = "ctlDriveSpace"
        ctlDriveSpace.Size = New Size(199, 12)
        ctlDriveSpace.TabIndex = 19
        ' 
        ' pnlHeader
        ' 
        pnlHeader.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        pnlHeader.AutoScrollMargin = New Size(0, 10)
        pnlHeader.BackColor = Color.FromArgb(CByte(64), CByte(64), CByte(64))
        pnlHeader.BackgroundImage = CType(resources.GetObject("pnlHeader.BackgroundImage"), Image)
        pnlHeader.BackgroundImageLayout = ImageLayout.None
        pnlHeader.Controls.Add(cmdInfo)
        pnlHeader.Controls.Add(cmdSettings)
        pnlHeader.Controls.Add(cmdStart)
        pnlHeader.Controls.Add(cmdStop)
        pnlHeader.Controls.Add(pnlStatus)
        pnlHeader.Location = New Point(0, 0)
        pnlHeader.Name = "pnlHeader"
        pnlHeader.Size = New Size(800, 32)
        pnlHeader.TabIndex = 18
        ' 
        ' pnlStatus
        ' 
        pnlStatus.BackColor = Color.FromArgb(CByte(64), CByte(64), CByte(64))
        pnlStatus.BackgroundImage = CType(resources.GetObject("pnlStatus.BackgroundImage"), Image)
        pnlStatus.BackgroundImageLayout = ImageLayout.Center
        pnlStatus.BorderStyle = BorderStyle.FixedSingle
        pnlStatus.Location = New Point(2, 2)
        pnlStatus.Name = "pnlStatus"
        pnlStatus.Size = New Size(28, 28)
        pnlStatus.TabIndex = 1
        ' 
        ' lblTotalDiskSpaceUsed
        ' 
        lblTotalDiskSpaceUsed.AutoSize = True
        lblTotalDiskSpaceUsed.Location = New Point(331, 89)
        lblTotalDiskSpaceUsed.Name = "lblTotalDiskSpaceUsed"
        lblTotalDiskSpaceUsed.Size = New Size(15, 13)
        lblTotalDiskSpaceUsed.TabIndex = 20
        lblTotalDiskSpaceUsed.Text = "#"
        ' 
        ' ctlPeakLeft
        ' 
        ctlPeakLeft.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Right
        ctlPeakLeft.BackColor = Color.Gray
        ctlPeakLeft.BorderStyle = BorderStyle.FixedSingle
        ctlPeakLeft.Location = New Point(773, 44)
        ctlPeakLeft.Name = "ctlPeakLeft"
        ctlPeakLeft.Size = New Size(9, 242)
        ctlPeakLeft.TabIndex = 15
        ctlPeakLeft.Value = 0R
        ctlPeakLeft.VUImage = Nothing
        ' 
        ' ctlPeakRight
        ' 
        ctlPeakRight.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Right
        ctlPeakRight.BackColor = Color.Gray
        ctlPeakRight.BorderStyle = BorderStyle.FixedSingle
        ctlPeakRight.Location = New Point(785, 44)
        ctlPeakRight.Name = "ctlPeakRight"
        ctlPeakRight.Size = New Size(9, 242)
        ctlPeakRight.TabIndex = 16
        ctlPeakRight.Value = 0R
        ctlPeakRight.VUImage = Nothing
        ' 
        ' UUIStream
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = Color.Silver
        Controls.Add(ctlPeakRight)
        Controls.Add(ctlPeakLeft)
        Controls.Add(lblTotalDiskSpaceUsed)
        Controls.Add(ctlDriveSpace)
        Controls.Add(pnlHeader)
        Controls.Add(tvwInMessages)
        Controls.Add(lvwHardware)
        Controls.Add(lblMetadata)
        Controls.Add(pnlServiceConnection)
        Controls.Add(lblServiceConnectionCap)
        Controls.Add(lblMetadataCap)
        Controls.Add(lblDriveSpaceCap)
        Controls.Add(lblPath)
        Controls.Add(lblSource)
        Controls.Add(lblDestinationCap)
        Controls.Add(lblSourceCap)
        DoubleBuffered = True
        Font = New Font("Tahoma", 8.25F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        Name = "UUIStream"
        Size = New Size(800, 293)
        cmsMain.ResumeLayout(False)
        pnlHeader.ResumeLayout(False)
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents lblMetadataCap As Label
    Friend WithEvents lblDriveSpaceCap As Label
    Friend WithEvents lblPath As Label
    Friend WithEvents lblSource As Label
    Friend WithEvents lblDestinationCap As Label
    Friend WithEvents lblSourceCap As Label
    Friend WithEvents tmrDriveSpace As Timer
    Friend WithEvents cmsMain As ContextMenuStrip
    Friend WithEvents mnuContextCopy As ToolStripMenuItem
    Friend WithEvents mnuContextOpenInExplorer As ToolStripMenuItem
    Friend WithEvents tipMain As ToolTip
    Friend WithEvents imgStatusIcons As ImageList
    Friend WithEvents lblServiceConnectionCap As Label
    Friend WithEvents pnlServiceConnection As Panel
    Friend WithEvents lblMetadata As Label
    Friend WithEvents lvwHardware As ListView
    Friend WithEvents imgMessages As ImageList
    Friend WithEvents tvwInMessages As TreeView
    Friend WithEvents pnlHeader As UStreamBanner
    Friend WithEvents cmdInfo As Button
    Friend WithEvents cmdSettings As Button
    Friend WithEvents cmdStart As Button
    Friend WithEvents cmdStop As Button
    Friend WithEvents pnlStatus As Panel
    Friend WithEvents ctlDriveSpace As UStreamDiskSpace
    Friend WithEvents lblTotalDiskSpaceUsed As Label
    Friend WithEvents ctlPeakLeft As MLRecorderPeakBar
    Friend WithEvents ctlPeakRight As MLRecorderPeakBar
End Class
