<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPassword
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
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmPassword))
    Me.tabModes = New System.Windows.Forms.TabControl()
    Me.TabPage1 = New System.Windows.Forms.TabPage()
    Me.pnlEnter = New System.Windows.Forms.Panel()
    Me.lblEnterPassword = New System.Windows.Forms.Label()
    Me.txtEnterPassword = New System.Windows.Forms.TextBox()
    Me.TabPage2 = New System.Windows.Forms.TabPage()
    Me.pnlChange = New System.Windows.Forms.Panel()
    Me.lblExistingPassword = New System.Windows.Forms.Label()
    Me.txtConfirmNewPassword = New System.Windows.Forms.TextBox()
    Me.txtNewPassword = New System.Windows.Forms.TextBox()
    Me.lblConfirmNewPassword = New System.Windows.Forms.Label()
    Me.txtExistingPassword = New System.Windows.Forms.TextBox()
    Me.lblNewPassword = New System.Windows.Forms.Label()
    Me.cmdOK = New System.Windows.Forms.Button()
    Me.cmdCancel = New System.Windows.Forms.Button()
    Me.tabModes.SuspendLayout()
    Me.TabPage1.SuspendLayout()
    Me.pnlEnter.SuspendLayout()
    Me.TabPage2.SuspendLayout()
    Me.pnlChange.SuspendLayout()
    Me.SuspendLayout()
    ' 
    ' tabModes
    ' 
    Me.tabModes.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or System.Windows.Forms.AnchorStyles.Left) _
                Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.tabModes.Controls.Add(Me.TabPage1)
    Me.tabModes.Controls.Add(Me.TabPage2)
    Me.tabModes.Location = New System.Drawing.Point(12, 12)
    Me.tabModes.Name = "tabModes"
    Me.tabModes.SelectedIndex = 0
    Me.tabModes.Size = New System.Drawing.Size(360, 188)
    Me.tabModes.TabIndex = 0
    ' 
    ' TabPage1
    ' 
    Me.TabPage1.Controls.Add(Me.pnlEnter)
    Me.TabPage1.Location = New System.Drawing.Point(4, 22)
    Me.TabPage1.Name = "TabPage1"
    Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
    Me.TabPage1.Size = New System.Drawing.Size(352, 162)
    Me.TabPage1.TabIndex = 0
    Me.TabPage1.Text = "Enter"
    Me.TabPage1.UseVisualStyleBackColor = True
    ' 
    ' pnlEnter
    ' 
    Me.pnlEnter.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or System.Windows.Forms.AnchorStyles.Left) _
                Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.pnlEnter.Controls.Add(Me.lblEnterPassword)
    Me.pnlEnter.Controls.Add(Me.txtEnterPassword)
    Me.pnlEnter.Location = New System.Drawing.Point(6, 6)
    Me.pnlEnter.Name = "pnlEnter"
    Me.pnlEnter.Size = New System.Drawing.Size(340, 150)
    Me.pnlEnter.TabIndex = 2
    ' 
    ' lblEnterPassword
    ' 
    Me.lblEnterPassword.AutoSize = True
    Me.lblEnterPassword.Location = New System.Drawing.Point(3, 11)
    Me.lblEnterPassword.Name = "lblEnterPassword"
    Me.lblEnterPassword.Size = New System.Drawing.Size(178, 13)
    Me.lblEnterPassword.TabIndex = 0
    Me.lblEnterPassword.Text = "Enter password to change settings:"
    ' 
    ' txtEnterPassword
    ' 
    Me.txtEnterPassword.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.txtEnterPassword.Location = New System.Drawing.Point(6, 27)
    Me.txtEnterPassword.Name = "txtEnterPassword"
    Me.txtEnterPassword.PasswordChar = "*"c
    Me.txtEnterPassword.Size = New System.Drawing.Size(331, 21)
    Me.txtEnterPassword.TabIndex = 0
    ' 
    ' TabPage2
    ' 
    Me.TabPage2.Controls.Add(Me.pnlChange)
    Me.TabPage2.Location = New System.Drawing.Point(4, 22)
    Me.TabPage2.Name = "TabPage2"
    Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
    Me.TabPage2.Size = New System.Drawing.Size(352, 162)
    Me.TabPage2.TabIndex = 1
    Me.TabPage2.Text = "Change"
    Me.TabPage2.UseVisualStyleBackColor = True
    ' 
    ' pnlChange
    ' 
    Me.pnlChange.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) Or System.Windows.Forms.AnchorStyles.Left) _
                Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.pnlChange.Controls.Add(Me.lblExistingPassword)
    Me.pnlChange.Controls.Add(Me.txtConfirmNewPassword)
    Me.pnlChange.Controls.Add(Me.txtNewPassword)
    Me.pnlChange.Controls.Add(Me.lblConfirmNewPassword)
    Me.pnlChange.Controls.Add(Me.txtExistingPassword)
    Me.pnlChange.Controls.Add(Me.lblNewPassword)
    Me.pnlChange.Location = New System.Drawing.Point(3, 3)
    Me.pnlChange.Name = "pnlChange"
    Me.pnlChange.Size = New System.Drawing.Size(346, 156)
    Me.pnlChange.TabIndex = 6
    ' 
    ' lblExistingPassword
    ' 
    Me.lblExistingPassword.AutoSize = True
    Me.lblExistingPassword.Location = New System.Drawing.Point(3, 0)
    Me.lblExistingPassword.Name = "lblExistingPassword"
    Me.lblExistingPassword.Size = New System.Drawing.Size(126, 13)
    Me.lblExistingPassword.TabIndex = 0
    Me.lblExistingPassword.Text = "Enter existing password:"
    ' 
    ' txtConfirmNewPassword
    ' 
    Me.txtConfirmNewPassword.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.txtConfirmNewPassword.Location = New System.Drawing.Point(3, 110)
    Me.txtConfirmNewPassword.MaxLength = 50
    Me.txtConfirmNewPassword.Name = "txtConfirmNewPassword"
    Me.txtConfirmNewPassword.PasswordChar = "*"c
    Me.txtConfirmNewPassword.Size = New System.Drawing.Size(337, 21)
    Me.txtConfirmNewPassword.TabIndex = 3
    ' 
    ' txtNewPassword
    ' 
    Me.txtNewPassword.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.txtNewPassword.Location = New System.Drawing.Point(3, 63)
    Me.txtNewPassword.MaxLength = 50
    Me.txtNewPassword.Name = "txtNewPassword"
    Me.txtNewPassword.PasswordChar = "*"c
    Me.txtNewPassword.Size = New System.Drawing.Size(337, 21)
    Me.txtNewPassword.TabIndex = 2
    ' 
    ' lblConfirmNewPassword
    ' 
    Me.lblConfirmNewPassword.AutoSize = True
    Me.lblConfirmNewPassword.Location = New System.Drawing.Point(3, 94)
    Me.lblConfirmNewPassword.Name = "lblConfirmNewPassword"
    Me.lblConfirmNewPassword.Size = New System.Drawing.Size(120, 13)
    Me.lblConfirmNewPassword.TabIndex = 2
    Me.lblConfirmNewPassword.Text = "Confirm new password:"
    ' 
    ' txtExistingPassword
    ' 
    Me.txtExistingPassword.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.txtExistingPassword.Location = New System.Drawing.Point(3, 16)
    Me.txtExistingPassword.Name = "txtExistingPassword"
    Me.txtExistingPassword.PasswordChar = "*"c
    Me.txtExistingPassword.Size = New System.Drawing.Size(337, 21)
    Me.txtExistingPassword.TabIndex = 1
    ' 
    ' lblNewPassword
    ' 
    Me.lblNewPassword.AutoSize = True
    Me.lblNewPassword.Location = New System.Drawing.Point(3, 47)
    Me.lblNewPassword.Name = "lblNewPassword"
    Me.lblNewPassword.Size = New System.Drawing.Size(109, 13)
    Me.lblNewPassword.TabIndex = 1
    Me.lblNewPassword.Text = "Enter new password:"
    ' 
    ' cmdOK
    ' 
    Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.cmdOK.Location = New System.Drawing.Point(216, 206)
    Me.cmdOK.Name = "cmdOK"
    Me.cmdOK.Size = New System.Drawing.Size(75, 23)
    Me.cmdOK.TabIndex = 4
    Me.cmdOK.Text = "OK"
    Me.cmdOK.UseVisualStyleBackColor = True
    ' 
    ' cmdCancel
    ' 
    Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
    Me.cmdCancel.Location = New System.Drawing.Point(297, 206)
    Me.cmdCancel.Name = "cmdCancel"
    Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
    Me.cmdCancel.TabIndex = 5
    Me.cmdCancel.Text = "Cancel"
    Me.cmdCancel.UseVisualStyleBackColor = True
    ' 
    ' frmPassword
    ' 
    Me.AcceptButton = Me.cmdOK
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.CancelButton = Me.cmdCancel
    Me.ClientSize = New System.Drawing.Size(384, 241)
    Me.Controls.Add(Me.cmdOK)
    Me.Controls.Add(Me.cmdCancel)
    Me.Controls.Add(Me.tabModes)
    Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
    Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.MinimumSize = New System.Drawing.Size(353, 212)
    Me.Name = "frmPassword"
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
    Me.Text = "Password"
    Me.tabModes.ResumeLayout(False)
    Me.TabPage1.ResumeLayout(False)
    Me.pnlEnter.ResumeLayout(False)
    Me.pnlEnter.PerformLayout()
    Me.TabPage2.ResumeLayout(False)
    Me.pnlChange.ResumeLayout(False)
    Me.pnlChange.PerformLayout()
    Me.ResumeLayout(False)
  End Sub
  Friend WithEvents tabModes As System.Windows.Forms.TabControl
  Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
  Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
  Friend WithEvents cmdOK As System.Windows.Forms.Button
  Friend WithEvents cmdCancel As System.Windows.Forms.Button
  Friend WithEvents pnlEnter As System.Windows.Forms.Panel
  Friend WithEvents lblEnterPassword As System.Windows.Forms.Label
  Friend WithEvents txtEnterPassword As System.Windows.Forms.TextBox
  Friend WithEvents pnlChange As System.Windows.Forms.Panel
  Friend WithEvents lblExistingPassword As System.Windows.Forms.Label
  Friend WithEvents txtConfirmNewPassword As System.Windows.Forms.TextBox
  Friend WithEvents txtNewPassword As System.Windows.Forms.TextBox
  Friend WithEvents lblConfirmNewPassword As System.Windows.Forms.Label
  Friend WithEvents txtExistingPassword As System.Windows.Forms.TextBox
  Friend WithEvents lblNewPassword As System.Windows.Forms.Label
End Class
