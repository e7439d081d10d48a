<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Log
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
		Me.lblLogName = New System.Windows.Forms.Label()
		Me.pnlState = New System.Windows.Forms.Panel()
		Me.lblLastFileDesc = New System.Windows.Forms.Label()
		Me.lblNowPlayingDesc = New System.Windows.Forms.Label()
		Me.lblDABDesc = New System.Windows.Forms.Label()
		Me.lblStreamDesc = New System.Windows.Forms.Label()
		Me.lblTwitterDesc = New System.Windows.Forms.Label()
		Me.lblChecking = New System.Windows.Forms.Label()
		Me.lblLastFile = New System.Windows.Forms.Label()
		Me.tipMain = New System.Windows.Forms.ToolTip(Me.components)
		Me.lblStream = New System.Windows.Forms.Label()
		Me.lblTwitter = New System.Windows.Forms.Label()
		Me.lblNowPlaying = New System.Windows.Forms.Label()
		Me.lblDAB = New System.Windows.Forms.Label()
		Me.lblError = New System.Windows.Forms.Label()
		Me.SuspendLayout()
		'
		'lblLogName
		'
		Me.lblLogName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.lblLogName.AutoEllipsis = True
		Me.lblLogName.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblLogName.ForeColor = System.Drawing.Color.Black
		Me.lblLogName.Location = New System.Drawing.Point(52, 4)
		Me.lblLogName.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
		Me.lblLogName.Name = "lblLogName"
		Me.lblLogName.Size = New System.Drawing.Size(394, 21)
		Me.lblLogName.TabIndex = 0
		Me.lblLogName.Text = "#"
		'
		'pnlState
		'
		Me.pnlState.BackColor = System.Drawing.Color.Gray
		Me.pnlState.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.pnlState.Location = New System.Drawing.Point(31, 5)
		Me.pnlState.Name = "pnlState"
		Me.pnlState.Size = New System.Drawing.Size(16, 16)
		Me.pnlState.TabIndex = 2
		'
		'lblLastFileDesc
		'
		Me.lblLastFileDesc.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.lblLastFileDesc.AutoSize = True
		Me.lblLastFileDesc.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblLastFileDesc.ForeColor = System.Drawing.Color.Black
		Me.lblLastFileDesc.Location = New System.Drawing.Point(465, 7)
		Me.lblLastFileDesc.Name = "lblLastFileDesc"
		Me.lblLastFileDesc.Size = New System.Drawing.Size(52, 13)
		Me.lblLastFileDesc.TabIndex = 3
		Me.lblLastFileDesc.Text = "Last Log:"
		'
		'lblNowPlayingDesc
		'
		Me.lblNowPlayingDesc.AutoSize = True
		Me.lblNowPlayingDesc.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblNowPlayingDesc.ForeColor = System.Drawing.Color.Black
		Me.lblNowPlayingDesc.Location = New System.Drawing.Point(28, 25)
		Me.lblNowPlayingDesc.Name = "lblNowPlayingDesc"
		Me.lblNowPlayingDesc.Size = New System.Drawing.Size(74, 13)
		Me.lblNowPlayingDesc.TabIndex = 4
		Me.lblNowPlayingDesc.Text = "Now Playing:"
		'
		'lblDABDesc
		'
		Me.lblDABDesc.AutoSize = True
		Me.lblDABDesc.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblDABDesc.ForeColor = System.Drawing.Color.Black
		Me.lblDABDesc.Location = New System.Drawing.Point(28, 38)
		Me.lblDABDesc.Name = "lblDABDesc"
		Me.lblDABDesc.Size = New System.Drawing.Size(32, 13)
		Me.lblDABDesc.TabIndex = 5
		Me.lblDABDesc.Text = "DAB:"
		'
		'lblStreamDesc
		'
		Me.lblStreamDesc.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.lblStreamDesc.AutoSize = True
		Me.lblStreamDesc.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblStreamDesc.ForeColor = System.Drawing.Color.Black
		Me.lblStreamDesc.Location = New System.Drawing.Point(284, 25)
		Me.lblStreamDesc.Name = "lblStreamDesc"
		Me.lblStreamDesc.Size = New System.Drawing.Size(45, 13)
		Me.lblStreamDesc.TabIndex = 6
		Me.lblStreamDesc.Text = "Stream:"
		'
		'lblTwitterDesc
		'
		Me.lblTwitterDesc.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.lblTwitterDesc.AutoSize = True
		Me.lblTwitterDesc.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblTwitterDesc.ForeColor = System.Drawing.Color.Black
		Me.lblTwitterDesc.Location = New System.Drawing.Point(284, 38)
		Me.lblTwitterDesc.Name = "lblTwitterDesc"
		Me.lblTwitterDesc.Size = New System.Drawing.Size(44, 13)
		Me.lblTwitterDesc.TabIndex = 7
		Me.lblTwitterDesc.Text = "Twitter:"
		'
		'lblChecking
		'
		Me.lblChecking.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.lblChecking.BackColor = System.Drawing.Color.Silver
		Me.lblChecking.ForeColor = System.Drawing.Color.White
		Me.lblChecking.Location = New System.Drawing.Point(0, 0)
		Me.lblChecking.Name = "lblChecking"
		Me.lblChecking.Size = New System.Drawing.Size(21, 75)
		Me.lblChecking.TabIndex = 8
		Me.lblChecking.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		'
		'lblLastFile
		'
		Me.lblLastFile.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.lblLastFile.AutoSize = True
		Me.lblLastFile.Location = New System.Drawing.Point(517, 1)
		Me.lblLastFile.Name = "lblLastFile"
		Me.lblLastFile.Size = New System.Drawing.Size(49, 21)
		Me.lblLastFile.TabIndex = 9
		Me.lblLastFile.Text = "14:02"
		'
		'tipMain
		'
		Me.tipMain.AutoPopDelay = 5000
		Me.tipMain.InitialDelay = 50
		Me.tipMain.ReshowDelay = 10
		Me.tipMain.ShowAlways = True
		'
		'lblStream
		'
		Me.lblStream.AutoEllipsis = True
		Me.lblStream.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblStream.Location = New System.Drawing.Point(335, 25)
		Me.lblStream.Name = "lblStream"
		Me.lblStream.Size = New System.Drawing.Size(231, 17)
		Me.lblStream.TabIndex = 10
		Me.lblStream.Text = "#"
		'
		'lblTwitter
		'
		Me.lblTwitter.AutoEllipsis = True
		Me.lblTwitter.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblTwitter.Location = New System.Drawing.Point(335, 38)
		Me.lblTwitter.Name = "lblTwitter"
		Me.lblTwitter.Size = New System.Drawing.Size(231, 17)
		Me.lblTwitter.TabIndex = 11
		Me.lblTwitter.Text = "#"
		'
		'lblNowPlaying
		'
		Me.lblNowPlaying.AutoEllipsis = True
		Me.lblNowPlaying.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblNowPlaying.Location = New System.Drawing.Point(108, 25)
		Me.lblNowPlaying.Name = "lblNowPlaying"
		Me.lblNowPlaying.Size = New System.Drawing.Size(170, 17)
		Me.lblNowPlaying.TabIndex = 12
		Me.lblNowPlaying.Text = "#"
		'
		'lblDAB
		'
		Me.lblDAB.AutoEllipsis = True
		Me.lblDAB.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblDAB.Location = New System.Drawing.Point(108, 38)
		Me.lblDAB.Name = "lblDAB"
		Me.lblDAB.Size = New System.Drawing.Size(170, 17)
		Me.lblDAB.TabIndex = 13
		Me.lblDAB.Text = "#"
		'
		'lblError
		'
		Me.lblError.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.lblError.AutoEllipsis = True
		Me.lblError.BackColor = System.Drawing.Color.Yellow
		Me.lblError.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.lblError.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblError.Location = New System.Drawing.Point(23, 54)
		Me.lblError.Name = "lblError"
		Me.lblError.Size = New System.Drawing.Size(547, 19)
		Me.lblError.TabIndex = 14
		Me.lblError.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		Me.lblError.Visible = False
		'
		'Log
		'
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
		Me.BackColor = System.Drawing.Color.White
		Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.Controls.Add(Me.lblError)
		Me.Controls.Add(Me.lblDAB)
		Me.Controls.Add(Me.lblNowPlaying)
		Me.Controls.Add(Me.lblTwitter)
		Me.Controls.Add(Me.lblStream)
		Me.Controls.Add(Me.lblLastFile)
		Me.Controls.Add(Me.lblChecking)
		Me.Controls.Add(Me.lblTwitterDesc)
		Me.Controls.Add(Me.lblStreamDesc)
		Me.Controls.Add(Me.lblDABDesc)
		Me.Controls.Add(Me.lblNowPlayingDesc)
		Me.Controls.Add(Me.lblLastFileDesc)
		Me.Controls.Add(Me.pnlState)
		Me.Controls.Add(Me.lblLogName)
		Me.DoubleBuffered = True
		Me.Font = New System.Drawing.Font("Segoe UI", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Margin = New System.Windows.Forms.Padding(4, 5, 4, 5)
		Me.Name = "Log"
		Me.Size = New System.Drawing.Size(574, 75)
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub

	Friend WithEvents lblLogName As System.Windows.Forms.Label
	Friend WithEvents pnlState As System.Windows.Forms.Panel
	Friend WithEvents lblLastFileDesc As System.Windows.Forms.Label
	Friend WithEvents lblNowPlayingDesc As System.Windows.Forms.Label
	Friend WithEvents lblDABDesc As System.Windows.Forms.Label
	Friend WithEvents lblStreamDesc As System.Windows.Forms.Label
	Friend WithEvents lblTwitterDesc As System.Windows.Forms.Label
	Friend WithEvents lblChecking As System.Windows.Forms.Label
	Friend WithEvents lblLastFile As System.Windows.Forms.Label
	Friend WithEvents tipMain As System.Windows.Forms.ToolTip
	Friend WithEvents lblStream As System.Windows.Forms.Label
	Friend WithEvents lblTwitter As System.Windows.Forms.Label
	Friend WithEvents lblNowPlaying As System.Windows.Forms.Label
	Friend WithEvents lblDAB As System.Windows.Forms.Label
	Friend WithEvents lblError As System.Windows.Forms.Label
End Class
