<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmExtendedInfo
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmExtendedInfo))
        Me.lblBannerText = New System.Windows.Forms.Label()
        Me.tmrInfo = New System.Windows.Forms.Timer(Me.components)
        Me.cmdClose = New System.Windows.Forms.Button()
        Me.pnlItems = New System.Windows.Forms.Panel()
        Me.pnlServiceConnection = New System.Windows.Forms.Panel()
        Me.SuspendLayout()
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
        Me.lblBannerText.Size = New System.Drawing.Size(624, 40)
        Me.lblBannerText.TabIndex = 0
        Me.lblBannerText.Text = "Recorder Information"
        Me.lblBannerText.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblBannerText.UseMnemonic = False
        '
        'tmrInfo
        '
        Me.tmrInfo.Interval = 2000
        '
        'cmdClose
        '
        Me.cmdClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdClose.Location = New System.Drawing.Point(537, 381)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(75, 23)
        Me.cmdClose.TabIndex = 2
        Me.cmdClose.Text = "Close"
        Me.cmdClose.UseVisualStyleBackColor = True
        '
        'pnlItems
        '
        Me.pnlItems.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlItems.AutoScroll = True
        Me.pnlItems.AutoScrollMargin = New System.Drawing.Size(0, 10)
        Me.pnlItems.BackColor = System.Drawing.SystemColors.Control
        Me.pnlItems.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlItems.Location = New System.Drawing.Point(12, 52)
        Me.pnlItems.Name = "pnlItems"
        Me.pnlItems.Size = New System.Drawing.Size(600, 321)
        Me.pnlItems.TabIndex = 1
        '
        'pnlServiceConnection
        '
        Me.pnlServiceConnection.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.pnlServiceConnection.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlServiceConnection.Location = New System.Drawing.Point(12, 41)
        Me.pnlServiceConnection.Name = "pnlServiceConnection"
        Me.pnlServiceConnection.Size = New System.Drawing.Size(10, 10)
        Me.pnlServiceConnection.TabIndex = 3
        '
        'frmExtendedInfo
        '
        Me.AcceptButton = Me.cmdClose
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(624, 416)
        Me.Controls.Add(Me.pnlServiceConnection)
        Me.Controls.Add(Me.pnlItems)
        Me.Controls.Add(Me.cmdClose)
        Me.Controls.Add(Me.lblBannerText)
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "frmExtendedInfo"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Recorder Information"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblBannerText As System.Windows.Forms.Label
    Friend WithEvents tmrInfo As System.Windows.Forms.Timer
    Friend WithEvents cmdClose As System.Windows.Forms.Button
    Friend WithEvents pnlItems As System.Windows.Forms.Panel
    Friend WithEvents pnlServiceConnection As System.Windows.Forms.Panel
End Class
