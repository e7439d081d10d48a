<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class USQLConnection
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(USQLConnection))
        Me.cmdBrowseSQLServers = New System.Windows.Forms.Button()
        Me.lblSearchingSQL = New System.Windows.Forms.Label()
        Me.comboAuthentication = New System.Windows.Forms.ComboBox()
        Me.comboServerName = New System.Windows.Forms.ComboBox()
        Me.chkAdditional = New System.Windows.Forms.CheckBox()
        Me.lblPasswordDesc = New System.Windows.Forms.Label()
        Me.lblLoginNameDesc = New System.Windows.Forms.Label()
        Me.lblAuthenticationDesc = New System.Windows.Forms.Label()
        Me.lblServerNameDesc = New System.Windows.Forms.Label()
        Me.optAdvancedMode = New System.Windows.Forms.RadioButton()
        Me.optStandardMode = New System.Windows.Forms.RadioButton()
        Me.txtAdditional = New GaldeLio.USelectTextBox()
        Me.txtAdvancedConfig = New GaldeLio.USelectTextBox()
        Me.txtPassword = New GaldeLio.USelectTextBox()
        Me.txtLoginName = New GaldeLio.USelectTextBox()
        Me.tipMain = New System.Windows.Forms.ToolTip(Me.components)
        Me.SuspendLayout()
        '
        'cmdBrowseSQLServers
        '
        Me.cmdBrowseSQLServers.Image = CType(resources.GetObject("cmdBrowseSQLServers.Image"), System.Drawing.Image)
        Me.cmdBrowseSQLServers.Location = New System.Drawing.Point(381, 30)
        Me.cmdBrowseSQLServers.Name = "cmdBrowseSQLServers"
        Me.cmdBrowseSQLServers.Size = New System.Drawing.Size(26, 23)
        Me.cmdBrowseSQLServers.TabIndex = 4
        Me.cmdBrowseSQLServers.Text = "?"
        Me.tipMain.SetToolTip(Me.cmdBrowseSQLServers, "Search Network for SQL Servers")
        Me.cmdBrowseSQLServers.UseVisualStyleBackColor = True
        '
        'lblSearchingSQL
        '
        Me.lblSearchingSQL.AutoSize = True
        Me.lblSearchingSQL.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.lblSearchingSQL.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblSearchingSQL.Location = New System.Drawing.Point(228, 11)
        Me.lblSearchingSQL.Name = "lblSearchingSQL"
        Me.lblSearchingSQL.Size = New System.Drawing.Size(147, 15)
        Me.lblSearchingSQL.TabIndex = 1
        Me.lblSearchingSQL.Text = "Searching for SQL Servers..."
        Me.lblSearchingSQL.Visible = False
        '
        'comboAuthentication
        '
        Me.comboAuthentication.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.comboAuthentication.FormattingEnabled = True
        Me.comboAuthentication.Location = New System.Drawing.Point(153, 59)
        Me.comboAuthentication.Name = "comboAuthentication"
        Me.comboAuthentication.Size = New System.Drawing.Size(222, 21)
        Me.comboAuthentication.TabIndex = 6
        '
        'comboServerName
        '
        Me.comboServerName.FormattingEnabled = True
        Me.comboServerName.Location = New System.Drawing.Point(153, 32)
        Me.comboServerName.Name = "comboServerName"
        Me.comboServerName.Size = New System.Drawing.Size(222, 21)
        Me.comboServerName.TabIndex = 3
        '
        'chkAdditional
        '
        Me.chkAdditional.AutoSize = True
        Me.chkAdditional.Location = New System.Drawing.Point(23, 159)
        Me.chkAdditional.Name = "chkAdditional"
        Me.chkAdditional.Size = New System.Drawing.Size(135, 17)
        Me.chkAdditional.TabIndex = 11
        Me.chkAdditional.Text = "Additional Parameters:"
        Me.chkAdditional.UseVisualStyleBackColor = True
        '
        'lblPasswordDesc
        '
        Me.lblPasswordDesc.AutoSize = True
        Me.lblPasswordDesc.Location = New System.Drawing.Point(77, 116)
        Me.lblPasswordDesc.Name = "lblPasswordDesc"
        Me.lblPasswordDesc.Size = New System.Drawing.Size(57, 13)
        Me.lblPasswordDesc.TabIndex = 9
        Me.lblPasswordDesc.Text = "Password:"
        '
        'lblLoginNameDesc
        '
        Me.lblLoginNameDesc.AutoSize = True
        Me.lblLoginNameDesc.Location = New System.Drawing.Point(69, 89)
        Me.lblLoginNameDesc.Name = "lblLoginNameDesc"
        Me.lblLoginNameDesc.Size = New System.Drawing.Size(65, 13)
        Me.lblLoginNameDesc.TabIndex = 7
        Me.lblLoginNameDesc.Text = "Login name:"
        '
        'lblAuthenticationDesc
        '
        Me.lblAuthenticationDesc.AutoSize = True
        Me.lblAuthenticationDesc.Location = New System.Drawing.Point(28, 62)
        Me.lblAuthenticationDesc.Name = "lblAuthenticationDesc"
        Me.lblAuthenticationDesc.Size = New System.Drawing.Size(106, 13)
        Me.lblAuthenticationDesc.TabIndex = 5
        Me.lblAuthenticationDesc.Text = "User Authentication:"
        '
        'lblServerNameDesc
        '
        Me.lblServerNameDesc.AutoSize = True
        Me.lblServerNameDesc.Location = New System.Drawing.Point(28, 35)
        Me.lblServerNameDesc.Name = "lblServerNameDesc"
        Me.lblServerNameDesc.Size = New System.Drawing.Size(119, 13)
        Me.lblServerNameDesc.TabIndex = 2
        Me.lblServerNameDesc.Text = "Server\Instance Name:"
        '
        'optAdvancedMode
        '
        Me.optAdvancedMode.AutoSize = True
        Me.optAdvancedMode.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optAdvancedMode.Location = New System.Drawing.Point(11, 205)
        Me.optAdvancedMode.Name = "optAdvancedMode"
        Me.optAdvancedMode.Size = New System.Drawing.Size(163, 17)
        Me.optAdvancedMode.TabIndex = 13
        Me.optAdvancedMode.Text = "Advanced Configuration:"
        Me.optAdvancedMode.UseVisualStyleBackColor = True
        '
        'optStandardMode
        '
        Me.optStandardMode.AutoSize = True
        Me.optStandardMode.Checked = True
        Me.optStandardMode.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optStandardMode.Location = New System.Drawing.Point(11, 9)
        Me.optStandardMode.Name = "optStandardMode"
        Me.optStandardMode.Size = New System.Drawing.Size(159, 17)
        Me.optStandardMode.TabIndex = 0
        Me.optStandardMode.TabStop = True
        Me.optStandardMode.Text = "Standard Configuration:"
        Me.optStandardMode.UseVisualStyleBackColor = True
        '
        'txtAdditional
        '
        Me.txtAdditional.Location = New System.Drawing.Point(153, 157)
        Me.txtAdditional.Name = "txtAdditional"
        Me.txtAdditional.Size = New System.Drawing.Size(222, 21)
        Me.txtAdditional.TabIndex = 12
        Me.txtAdditional.TextMode = GaldeLio.USelectTextBox.TextModeEnum.Normal
        '
        'txtAdvancedConfig
        '
        Me.txtAdvancedConfig.Location = New System.Drawing.Point(31, 235)
        Me.txtAdvancedConfig.Name = "txtAdvancedConfig"
        Me.txtAdvancedConfig.Size = New System.Drawing.Size(344, 21)
        Me.txtAdvancedConfig.TabIndex = 14
        Me.txtAdvancedConfig.TextMode = GaldeLio.USelectTextBox.TextModeEnum.Normal
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(153, 113)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(222, 21)
        Me.txtPassword.TabIndex = 10
        Me.txtPassword.TextMode = GaldeLio.USelectTextBox.TextModeEnum.Normal
        '
        'txtLoginName
        '
        Me.txtLoginName.Location = New System.Drawing.Point(153, 86)
        Me.txtLoginName.Name = "txtLoginName"
        Me.txtLoginName.Size = New System.Drawing.Size(222, 21)
        Me.txtLoginName.TabIndex = 8
        Me.txtLoginName.TextMode = GaldeLio.USelectTextBox.TextModeEnum.Normal
        '
        'USQLConnection
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.Controls.Add(Me.txtAdditional)
        Me.Controls.Add(Me.txtAdvancedConfig)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.txtLoginName)
        Me.Controls.Add(Me.optStandardMode)
        Me.Controls.Add(Me.optAdvancedMode)
        Me.Controls.Add(Me.lblServerNameDesc)
        Me.Controls.Add(Me.cmdBrowseSQLServers)
        Me.Controls.Add(Me.lblAuthenticationDesc)
        Me.Controls.Add(Me.lblSearchingSQL)
        Me.Controls.Add(Me.comboAuthentication)
        Me.Controls.Add(Me.lblLoginNameDesc)
        Me.Controls.Add(Me.lblPasswordDesc)
        Me.Controls.Add(Me.comboServerName)
        Me.Controls.Add(Me.chkAdditional)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MinimumSize = New System.Drawing.Size(410, 270)
        Me.Name = "USQLConnection"
        Me.Size = New System.Drawing.Size(410, 270)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtPassword As USelectTextBox
    Friend WithEvents txtLoginName As USelectTextBox
    Friend WithEvents cmdBrowseSQLServers As System.Windows.Forms.Button
    Friend WithEvents lblSearchingSQL As System.Windows.Forms.Label
    Friend WithEvents comboAuthentication As System.Windows.Forms.ComboBox
    Friend WithEvents comboServerName As System.Windows.Forms.ComboBox
    Friend WithEvents chkAdditional As System.Windows.Forms.CheckBox
    Friend WithEvents lblPasswordDesc As System.Windows.Forms.Label
    Friend WithEvents lblLoginNameDesc As System.Windows.Forms.Label
    Friend WithEvents lblAuthenticationDesc As System.Windows.Forms.Label
    Friend WithEvents lblServerNameDesc As System.Windows.Forms.Label
    Friend WithEvents optAdvancedMode As System.Windows.Forms.RadioButton
    Friend WithEvents optStandardMode As System.Windows.Forms.RadioButton
    Friend WithEvents txtAdvancedConfig As USelectTextBox
    Friend WithEvents txtAdditional As USelectTextBox
    Friend WithEvents tipMain As System.Windows.Forms.ToolTip

End Class
