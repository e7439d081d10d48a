<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmHardwareLine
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
        Me.lblServer = New System.Windows.Forms.Label()
        Me.cboServer = New System.Windows.Forms.ComboBox()
        Me.lblDevice = New System.Windows.Forms.Label()
        Me.txtDeviceIndex = New GaldeLio.USelectTextBox()
        Me.txtDeviceName = New GaldeLio.USelectTextBox()
        Me.lblLine = New System.Windows.Forms.Label()
        Me.txtLineIndex = New GaldeLio.USelectTextBox()
        Me.txtLineName = New GaldeLio.USelectTextBox()
        Me.lblLocalName = New System.Windows.Forms.Label()
        Me.txtLocalName = New GaldeLio.USelectTextBox()
        Me.lblColour = New System.Windows.Forms.Label()
        Me.pnlColour = New System.Windows.Forms.Panel()
        Me.chkCapture = New System.Windows.Forms.CheckBox()
        Me.chkDisplay = New System.Windows.Forms.CheckBox()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.dlgColour = New System.Windows.Forms.ColorDialog()
        Me.SuspendLayout()
        'lblServer
        Me.lblServer.Location = New System.Drawing.Point(12, 15)
        Me.lblServer.Name = "lblServer"
        Me.lblServer.Size = New System.Drawing.Size(90, 13)
        Me.lblServer.Text = "&Server:"
        'cboServer
        Me.cboServer.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboServer.Location = New System.Drawing.Point(110, 12)
        Me.cboServer.Name = "cboServer"
        Me.cboServer.Size = New System.Drawing.Size(262, 21)
        Me.cboServer.TabIndex = 0
        'lblDevice
        Me.lblDevice.Location = New System.Drawing.Point(12, 42)
        Me.lblDevice.Name = "lblDevice"
        Me.lblDevice.Size = New System.Drawing.Size(90, 13)
        Me.lblDevice.Text = "&Device:"
        'txtDeviceIndex
        Me.txtDeviceIndex.TextMode = GaldeLio.USelectTextBox.TextModeEnum.Numbers
        Me.txtDeviceIndex.Location = New System.Drawing.Point(110, 39)
        Me.txtDeviceIndex.Name = "txtDeviceIndex"
        Me.txtDeviceIndex.Size = New System.Drawing.Size(40, 21)
        Me.txtDeviceIndex.TabIndex = 1
        'txtDeviceName
        Me.txtDeviceName.MaxLength = 50
        Me.txtDeviceName.Location = New System.Drawing.Point(156, 39)
        Me.txtDeviceName.Name = "txtDeviceName"
        Me.txtDeviceName.Size = New System.Drawing.Size(216, 21)
        Me.txtDeviceName.TabIndex = 2
        'lblLine
        Me.lblLine.Location = New System.Drawing.Point(12, 69)
        Me.lblLine.Name = "lblLine"
        Me.lblLine.Size = New System.Drawing.Size(90, 13)
        Me.lblLine.Text = "&Line:"
        'txtLineIndex
        Me.txtLineIndex.TextMode = GaldeLio.USelectTextBox.TextModeEnum.Numbers
        Me.txtLineIndex.Location = New System.Drawing.Point(110, 66)
        Me.txtLineIndex.Name = "txtLineIndex"
        Me.txtLineIndex.Size = New System.Drawing.Size(40, 21)
        Me.txtLineIndex.TabIndex = 3
        'txtLineName
        Me.txtLineName.MaxLength = 50
        Me.txtLineName.Location = New System.Drawing.Point(156, 66)
        Me.txtLineName.Name = "txtLineName"
        Me.txtLineName.Size = New System.Drawing.Size(216, 21)
        Me.txtLineName.TabIndex = 4
        'lblLocalName
        Me.lblLocalName.Location = New System.Drawing.Point(12, 96)
        Me.lblLocalName.Name = "lblLocalName"
        Me.lblLocalName.Size = New System.Drawing.Size(90, 13)
        Me.lblLocalName.Text = "Local &name:"
        'txtLocalName
        Me.txtLocalName.MaxLength = 50
        Me.txtLocalName.Location = New System.Drawing.Point(110, 93)
        Me.txtLocalName.Name = "txtLocalName"
        Me.txtLocalName.Size = New System.Drawing.Size(262, 21)
        Me.txtLocalName.TabIndex = 5
        'lblColour
        Me.lblColour.Location = New System.Drawing.Point(12, 123)
        Me.lblColour.Name = "lblColour"
        Me.lblColour.Size = New System.Drawing.Size(90, 13)
        Me.lblColour.Text = "Colour:"
        'pnlColour
        Me.pnlColour.BackColor = System.Drawing.Color.Red
        Me.pnlColour.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlColour.Cursor = System.Windows.Forms.Cursors.Hand
        Me.pnlColour.Location = New System.Drawing.Point(110, 120)
        Me.pnlColour.Name = "pnlColour"
        Me.pnlColour.Size = New System.Drawing.Size(40, 20)
        'chkCapture
        Me.chkCapture.Checked = True
        Me.chkCapture.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkCapture.Location = New System.Drawing.Point(110, 148)
        Me.chkCapture.Name = "chkCapture"
        Me.chkCapture.Size = New System.Drawing.Size(262, 17)
        Me.chkCapture.TabIndex = 6
        Me.chkCapture.Text = "&Capture the line's events"
        'chkDisplay
        Me.chkDisplay.Checked = True
        Me.chkDisplay.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkDisplay.Location = New System.Drawing.Point(110, 170)
        Me.chkDisplay.Name = "chkDisplay"
        Me.chkDisplay.Size = New System.Drawing.Size(262, 17)
        Me.chkDisplay.TabIndex = 7
        Me.chkDisplay.Text = "Show the line in &Playback"
        'cmdOK
        Me.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdOK.Location = New System.Drawing.Point(216, 200)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(75, 23)
        Me.cmdOK.TabIndex = 8
        Me.cmdOK.Text = "OK"
        'cmdCancel
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(297, 200)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancel.TabIndex = 9
        Me.cmdCancel.Text = "Cancel"
        'frmHardwareLine
        Me.AcceptButton = Me.cmdOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(384, 235)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.chkDisplay)
        Me.Controls.Add(Me.chkCapture)
        Me.Controls.Add(Me.pnlColour)
        Me.Controls.Add(Me.lblColour)
        Me.Controls.Add(Me.txtLocalName)
        Me.Controls.Add(Me.lblLocalName)
        Me.Controls.Add(Me.txtLineName)
        Me.Controls.Add(Me.txtLineIndex)
        Me.Controls.Add(Me.lblLine)
        Me.Controls.Add(Me.txtDeviceName)
        Me.Controls.Add(Me.txtDeviceIndex)
        Me.Controls.Add(Me.lblDevice)
        Me.Controls.Add(Me.cboServer)
        Me.Controls.Add(Me.lblServer)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmHardwareLine"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Hardware Line"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblServer As System.Windows.Forms.Label
    Friend WithEvents cboServer As System.Windows.Forms.ComboBox
    Friend WithEvents lblDevice As System.Windows.Forms.Label
    Friend WithEvents txtDeviceIndex As GaldeLio.USelectTextBox
    Friend WithEvents txtDeviceName As GaldeLio.USelectTextBox
    Friend WithEvents lblLine As System.Windows.Forms.Label
    Friend WithEvents txtLineIndex As GaldeLio.USelectTextBox
    Friend WithEvents txtLineName As GaldeLio.USelectTextBox
    Friend WithEvents lblLocalName As System.Windows.Forms.Label
    Friend WithEvents txtLocalName As GaldeLio.USelectTextBox
    Friend WithEvents lblColour As System.Windows.Forms.Label
    Friend WithEvents pnlColour As System.Windows.Forms.Panel
    Friend WithEvents chkCapture As System.Windows.Forms.CheckBox
    Friend WithEvents chkDisplay As System.Windows.Forms.CheckBox
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents dlgColour As System.Windows.Forms.ColorDialog
End Class
