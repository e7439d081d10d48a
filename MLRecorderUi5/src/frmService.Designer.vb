<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmService
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
                _cancelationToken?.Dispose()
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmService))
        Me.svcService = New System.ServiceProcess.ServiceController()
        Me.lblServiceStatus = New System.Windows.Forms.Label()
        Me.cmdClose = New System.Windows.Forms.Button()
        Me.cmdStartService = New System.Windows.Forms.Button()
        Me.cmdStopService = New System.Windows.Forms.Button()
        Me.lblBannerText = New System.Windows.Forms.Label()
        Me.imgIcons = New System.Windows.Forms.ImageList(Me.components)
        Me.cmdViewServices = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.lblServiceName = New System.Windows.Forms.Label()
        Me.lblSc = New System.Windows.Forms.Label()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblServiceStatus
        '
        Me.lblServiceStatus.BackColor = System.Drawing.Color.DarkGray
        Me.lblServiceStatus.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblServiceStatus.Location = New System.Drawing.Point(6, 37)
        Me.lblServiceStatus.Name = "lblServiceStatus"
        Me.lblServiceStatus.Padding = New System.Windows.Forms.Padding(34, 0, 0, 0)
        Me.lblServiceStatus.Size = New System.Drawing.Size(333, 21)
        Me.lblServiceStatus.TabIndex = 1
        Me.lblServiceStatus.Text = "Status: Not installed"
        Me.lblServiceStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'cmdClose
        '
        Me.cmdClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdClose.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdClose.Location = New System.Drawing.Point(276, 180)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(75, 23)
        Me.cmdClose.TabIndex = 2
        Me.cmdClose.Text = "Close"
        Me.cmdClose.UseVisualStyleBackColor = True
        '
        'cmdStartService
        '
        Me.cmdStartService.Location = New System.Drawing.Point(37, 69)
        Me.cmdStartService.Name = "cmdStartService"
        Me.cmdStartService.Size = New System.Drawing.Size(86, 29)
        Me.cmdStartService.TabIndex = 2
        Me.cmdStartService.Text = "&Start"
        Me.cmdStartService.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdStartService.UseVisualStyleBackColor = True
        '
        'cmdStopService
        '
        Me.cmdStopService.Location = New System.Drawing.Point(216, 69)
        Me.cmdStopService.Name = "cmdStopService"
        Me.cmdStopService.Size = New System.Drawing.Size(86, 29)
        Me.cmdStopService.TabIndex = 3
        Me.cmdStopService.Text = "S&top"
        Me.cmdStopService.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.cmdStopService.UseVisualStyleBackColor = True
        '
        'lblBannerText
        '
        Me.lblBannerText.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblBannerText.BackColor = System.Drawing.Color.Black
        Me.lblBannerText.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblBannerText.ForeColor = System.Drawing.Color.White
        Me.lblBannerText.Location = New System.Drawing.Point(-1, 0)
        Me.lblBannerText.Name = "lblBannerText"
        Me.lblBannerText.Padding = New System.Windows.Forms.Padding(2, 0, 0, 0)
        Me.lblBannerText.Size = New System.Drawing.Size(364, 40)
        Me.lblBannerText.TabIndex = 0
        Me.lblBannerText.Text = "Service"
        Me.lblBannerText.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'imgIcons
        '
        Me.imgIcons.ImageStream = CType(resources.GetObject("imgIcons.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgIcons.TransparentColor = System.Drawing.Color.Transparent
        Me.imgIcons.Images.SetKeyName(0, "cross24x24trans.gif")
        Me.imgIcons.Images.SetKeyName(1, "tick24x24trans.gif")
        Me.imgIcons.Images.SetKeyName(2, "question24x24trans copy.gif")
        '
        'cmdViewServices
        '
        Me.cmdViewServices.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdViewServices.Location = New System.Drawing.Point(10, 180)
        Me.cmdViewServices.Name = "cmdViewServices"
        Me.cmdViewServices.Size = New System.Drawing.Size(156, 23)
        Me.cmdViewServices.TabIndex = 1
        Me.cmdViewServices.Text = "&Windows Services..."
        Me.cmdViewServices.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.Controls.Add(Me.lblServiceName)
        Me.GroupBox1.Controls.Add(Me.lblSc)
        Me.GroupBox1.Controls.Add(Me.lblServiceStatus)
        Me.GroupBox1.Controls.Add(Me.cmdStopService)
        Me.GroupBox1.Controls.Add(Me.cmdStartService)
        Me.GroupBox1.Location = New System.Drawing.Point(10, 42)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(345, 132)
        Me.GroupBox1.TabIndex = 16
        Me.GroupBox1.TabStop = False
        '
        'lblServiceName
        '
        Me.lblServiceName.BackColor = System.Drawing.Color.White
        Me.lblServiceName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblServiceName.Location = New System.Drawing.Point(6, 14)
        Me.lblServiceName.Name = "lblServiceName"
        Me.lblServiceName.Size = New System.Drawing.Size(333, 21)
        Me.lblServiceName.TabIndex = 16
        Me.lblServiceName.Text = "Service Name:"
        Me.lblServiceName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblSc
        '
        Me.lblSc.Location = New System.Drawing.Point(6, 107)
        Me.lblSc.Name = "lblSc"
        Me.lblSc.Size = New System.Drawing.Size(333, 13)
        Me.lblSc.TabIndex = 15
        Me.lblSc.Text = "(elevation required to run sc.exe)"
        Me.lblSc.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblSc.Visible = False
        '
        'frmService
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdClose
        Me.ClientSize = New System.Drawing.Size(363, 215)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.cmdViewServices)
        Me.Controls.Add(Me.lblBannerText)
        Me.Controls.Add(Me.cmdClose)
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmService"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Recorder Service"
        Me.GroupBox1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents svcService As System.ServiceProcess.ServiceController
    Friend WithEvents lblServiceStatus As System.Windows.Forms.Label
    Friend WithEvents cmdClose As System.Windows.Forms.Button
    Friend WithEvents cmdStartService As System.Windows.Forms.Button
    Friend WithEvents cmdStopService As System.Windows.Forms.Button
    Friend WithEvents lblBannerText As System.Windows.Forms.Label
    Friend WithEvents imgIcons As System.Windows.Forms.ImageList
    Friend WithEvents cmdViewServices As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents lblSc As Label
    Friend WithEvents lblServiceName As Label
End Class
