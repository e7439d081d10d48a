<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmSqlBrowser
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmSqlBrowser))
        Dim SQLConnSettings8 As GaldeLio.MLCore5.SQLConnSettings = New GaldeLio.MLCore5.SQLConnSettings()
        Me.imgIcons = New System.Windows.Forms.ImageList(Me.components)
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.tmrEnumerate = New System.Windows.Forms.Timer(Me.components)
        Me.Process1 = New System.Diagnostics.Process()
        Me.tipMain = New System.Windows.Forms.ToolTip(Me.components)
        Me.ctlConnection = New GaldeLio.USQLConnection()
        Me.SuspendLayout()
        '
        'imgIcons
        '
        Me.imgIcons.ImageStream = CType(resources.GetObject("imgIcons.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgIcons.TransparentColor = System.Drawing.Color.Transparent
        Me.imgIcons.Images.SetKeyName(0, "SQLDatabase18x18trans.gif")
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.Location = New System.Drawing.Point(252, 287)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(75, 23)
        Me.cmdOK.TabIndex = 1
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(333, 287)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancel.TabIndex = 2
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'tmrEnumerate
        '
        Me.tmrEnumerate.Interval = 500
        '
        'Process1
        '
        Me.Process1.StartInfo.Domain = ""
        Me.Process1.StartInfo.LoadUserProfile = False
        Me.Process1.StartInfo.Password = Nothing
        Me.Process1.StartInfo.StandardErrorEncoding = Nothing
        Me.Process1.StartInfo.StandardOutputEncoding = Nothing
        Me.Process1.StartInfo.UserName = ""
        Me.Process1.SynchronizingObject = Me
        '
        'ctlConnection
        '
        Me.ctlConnection.BackColor = System.Drawing.SystemColors.Control
        Me.ctlConnection.BackColour = System.Drawing.SystemColors.Control
        SQLConnSettings8.AdditionalParameters = ""
        SQLConnSettings8.AdvancedSettingsString = "Data Source=;Integrated Security=SSPI;Persist Security Info=False;DataTypeCompat" & _
    "ibility=80;"
        SQLConnSettings8.AuthenticationMode = GaldeLio.MLCore5.SQLConnSettings.SQLAuthMode.Integrated_Security
        SQLConnSettings8.LoginName = ""
        SQLConnSettings8.Password = ""
        SQLConnSettings8.ServerNameInstance = ""
        SQLConnSettings8.ServerVersion = GaldeLio.MLCore5.SQLConnSettings.SQLVersion.SQLSvr2008
        SQLConnSettings8.SettingsMode = GaldeLio.MLCore5.SQLConnSettings.SQLSettingsMode.Easy
        SQLConnSettings8.SQLEnabled = True
        Me.ctlConnection.ConnectionSettings = SQLConnSettings8
        Me.ctlConnection.DisplayEnabledFrame = True
        Me.ctlConnection.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ctlConnection.Location = New System.Drawing.Point(5, 4)
        Me.ctlConnection.MinimumSize = New System.Drawing.Size(419, 279)
        Me.ctlConnection.Name = "ctlConnection"
        Me.ctlConnection.Size = New System.Drawing.Size(419, 279)
        Me.ctlConnection.SQLEnabled = True
        Me.ctlConnection.TabIndex = 0
        '
        'FrmSqlBrowser
        '
        Me.AcceptButton = Me.cmdOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(420, 322)
        Me.Controls.Add(Me.ctlConnection)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmSqlBrowser"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Edit SQL Server Connection"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents tmrEnumerate As System.Windows.Forms.Timer
    Friend WithEvents imgIcons As System.Windows.Forms.ImageList
    Friend WithEvents Process1 As System.Diagnostics.Process
    Friend WithEvents tipMain As System.Windows.Forms.ToolTip
    Friend WithEvents ctlConnection As GaldeLio.USQLConnection
End Class
