<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmChooseLogType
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmChooseLogType))
        Me.lblType = New System.Windows.Forms.Label()
        Me.pnlSoundcard = New System.Windows.Forms.Panel()
        Me.pnlInternet = New System.Windows.Forms.Panel()
        Me.lblSoundcard = New System.Windows.Forms.Label()
        Me.lblInternet = New System.Windows.Forms.Label()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.pnlRedSelection = New System.Windows.Forms.Panel()
        Me.lblBannerText = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lblType
        '
        Me.lblType.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblType.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblType.Location = New System.Drawing.Point(12, 51)
        Me.lblType.Name = "lblType"
        Me.lblType.Size = New System.Drawing.Size(457, 26)
        Me.lblType.TabIndex = 0
        Me.lblType.Text = "From where do you want to record the new Log?"
        Me.lblType.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pnlSoundcard
        '
        Me.pnlSoundcard.BackColor = System.Drawing.Color.White
        Me.pnlSoundcard.BackgroundImage = CType(resources.GetObject("pnlSoundcard.BackgroundImage"), System.Drawing.Image)
        Me.pnlSoundcard.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.pnlSoundcard.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlSoundcard.Location = New System.Drawing.Point(119, 88)
        Me.pnlSoundcard.Name = "pnlSoundcard"
        Me.pnlSoundcard.Size = New System.Drawing.Size(64, 64)
        Me.pnlSoundcard.TabIndex = 1
        '
        'pnlInternet
        '
        Me.pnlInternet.BackColor = System.Drawing.Color.White
        Me.pnlInternet.BackgroundImage = CType(resources.GetObject("pnlInternet.BackgroundImage"), System.Drawing.Image)
        Me.pnlInternet.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.pnlInternet.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlInternet.Location = New System.Drawing.Point(297, 88)
        Me.pnlInternet.Name = "pnlInternet"
        Me.pnlInternet.Size = New System.Drawing.Size(64, 64)
        Me.pnlInternet.TabIndex = 1
        '
        'lblSoundcard
        '
        Me.lblSoundcard.Location = New System.Drawing.Point(119, 166)
        Me.lblSoundcard.Name = "lblSoundcard"
        Me.lblSoundcard.Size = New System.Drawing.Size(64, 13)
        Me.lblSoundcard.TabIndex = 2
        Me.lblSoundcard.Text = "Soundcard"
        Me.lblSoundcard.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblInternet
        '
        Me.lblInternet.ForeColor = System.Drawing.Color.Gray
        Me.lblInternet.Location = New System.Drawing.Point(297, 166)
        Me.lblInternet.Name = "lblInternet"
        Me.lblInternet.Size = New System.Drawing.Size(64, 13)
        Me.lblInternet.TabIndex = 3
        Me.lblInternet.Text = "Internet"
        Me.lblInternet.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.cmdOK.Location = New System.Drawing.Point(313, 223)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(75, 23)
        Me.cmdOK.TabIndex = 4
        Me.cmdOK.TabStop = False
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(394, 223)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancel.TabIndex = 5
        Me.cmdCancel.TabStop = False
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'pnlRedSelection
        '
        Me.pnlRedSelection.BackColor = System.Drawing.Color.Lime
        Me.pnlRedSelection.Location = New System.Drawing.Point(115, 84)
        Me.pnlRedSelection.Name = "pnlRedSelection"
        Me.pnlRedSelection.Size = New System.Drawing.Size(72, 72)
        Me.pnlRedSelection.TabIndex = 6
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
        Me.lblBannerText.Size = New System.Drawing.Size(481, 40)
        Me.lblBannerText.TabIndex = 7
        Me.lblBannerText.Text = "Create New Log"
        Me.lblBannerText.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblBannerText.UseMnemonic = False
        '
        'frmChooseLogType
        '
        Me.AcceptButton = Me.cmdOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(481, 258)
        Me.Controls.Add(Me.lblBannerText)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.lblInternet)
        Me.Controls.Add(Me.lblSoundcard)
        Me.Controls.Add(Me.pnlInternet)
        Me.Controls.Add(Me.pnlSoundcard)
        Me.Controls.Add(Me.lblType)
        Me.Controls.Add(Me.pnlRedSelection)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmChooseLogType"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Create New Log"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblType As System.Windows.Forms.Label
    Friend WithEvents pnlSoundcard As System.Windows.Forms.Panel
    Friend WithEvents pnlInternet As System.Windows.Forms.Panel
    Friend WithEvents lblSoundcard As System.Windows.Forms.Label
    Friend WithEvents lblInternet As System.Windows.Forms.Label
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents pnlRedSelection As System.Windows.Forms.Panel
    Friend WithEvents lblBannerText As System.Windows.Forms.Label
End Class
