<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmLaunchChecks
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
        Me.lblBannerText = New System.Windows.Forms.Label()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lblBannerText
        '
        Me.lblBannerText.BackColor = System.Drawing.Color.Black
        Me.lblBannerText.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblBannerText.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblBannerText.ForeColor = System.Drawing.Color.White
        Me.lblBannerText.Location = New System.Drawing.Point(0, 0)
        Me.lblBannerText.Name = "lblBannerText"
        Me.lblBannerText.Padding = New System.Windows.Forms.Padding(2, 0, 0, 0)
        Me.lblBannerText.Size = New System.Drawing.Size(384, 40)
        Me.lblBannerText.TabIndex = 0
        Me.lblBannerText.Text = "Myriad Logging Recorder v5"
        Me.lblBannerText.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblBannerText.UseMnemonic = False
        '
        'lblStatus
        '
        Me.lblStatus.AutoEllipsis = True
        Me.lblStatus.Location = New System.Drawing.Point(12, 55)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(360, 20)
        Me.lblStatus.TabIndex = 1
        Me.lblStatus.Text = "Starting..."
        Me.lblStatus.UseMnemonic = False
        '
        'frmLaunchChecks
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(384, 91)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.lblBannerText)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmLaunchChecks"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Myriad Logging Recorder v5"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblBannerText As System.Windows.Forms.Label
    Friend WithEvents lblStatus As System.Windows.Forms.Label
End Class
