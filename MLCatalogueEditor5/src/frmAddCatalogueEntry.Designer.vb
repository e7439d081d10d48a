<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAddCatalogueEntry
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmAddCatalogueEntry))
        Me.fraMain = New System.Windows.Forms.GroupBox()
        Me.cmdBrowseSQL = New System.Windows.Forms.Button()
        Me.cmdRefresh = New System.Windows.Forms.Button()
        Me.txtSQLServer = New System.Windows.Forms.TextBox()
        Me.lblSQLServer = New System.Windows.Forms.Label()
        Me.cmdUnselectAll = New System.Windows.Forms.Button()
        Me.cmdSelectAll = New System.Windows.Forms.Button()
        Me.lvwItems = New System.Windows.Forms.ListView()
        Me.ColumnHeader1 = New System.Windows.Forms.ColumnHeader()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.fraMain.SuspendLayout
        Me.SuspendLayout
        '
        'fraMain
        '
        Me.fraMain.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom)  _
            Or System.Windows.Forms.AnchorStyles.Left)  _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.fraMain.Controls.Add(Me.cmdBrowseSQL)
        Me.fraMain.Controls.Add(Me.cmdRefresh)
        Me.fraMain.Controls.Add(Me.txtSQLServer)
        Me.fraMain.Controls.Add(Me.lblSQLServer)
        Me.fraMain.Controls.Add(Me.cmdUnselectAll)
        Me.fraMain.Controls.Add(Me.cmdSelectAll)
        Me.fraMain.Controls.Add(Me.lvwItems)
        Me.fraMain.Location = New System.Drawing.Point(12, 12)
        Me.fraMain.Name = "fraMain"
        Me.fraMain.Size = New System.Drawing.Size(463, 390)
        Me.fraMain.TabIndex = 0
        Me.fraMain.TabStop = false
        '
        'cmdBrowseSQL
        '
        Me.cmdBrowseSQL.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.cmdBrowseSQL.Location = New System.Drawing.Point(429, 32)
        Me.cmdBrowseSQL.Name = "cmdBrowseSQL"
        Me.cmdBrowseSQL.Size = New System.Drawing.Size(28, 23)
        Me.cmdBrowseSQL.TabIndex = 10
        Me.cmdBrowseSQL.Text = "..."
        Me.cmdBrowseSQL.UseVisualStyleBackColor = true
        '
        'cmdRefresh
        '
        Me.cmdRefresh.Enabled = false
        Me.cmdRefresh.Location = New System.Drawing.Point(9, 70)
        Me.cmdRefresh.Name = "cmdRefresh"
        Me.cmdRefresh.Size = New System.Drawing.Size(108, 23)
        Me.cmdRefresh.TabIndex = 5
        Me.cmdRefresh.Text = "Refresh Log List"
        Me.cmdRefresh.UseVisualStyleBackColor = true
        '
        'txtSQLServer
        '
        Me.txtSQLServer.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left)  _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.txtSQLServer.Location = New System.Drawing.Point(9, 33)
        Me.txtSQLServer.MaxLength = 255
        Me.txtSQLServer.Name = "txtSQLServer"
        Me.txtSQLServer.ReadOnly = true
        Me.txtSQLServer.Size = New System.Drawing.Size(414, 21)
        Me.txtSQLServer.TabIndex = 4
        '
        'lblSQLServer
        '
        Me.lblSQLServer.AutoSize = true
        Me.lblSQLServer.Location = New System.Drawing.Point(6, 17)
        Me.lblSQLServer.Name = "lblSQLServer"
        Me.lblSQLServer.Size = New System.Drawing.Size(122, 13)
        Me.lblSQLServer.TabIndex = 3
        Me.lblSQLServer.Text = "SQL Server Connection:"
        '
        'cmdUnselectAll
        '
        Me.cmdUnselectAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left),System.Windows.Forms.AnchorStyles)
        Me.cmdUnselectAll.Enabled = false
        Me.cmdUnselectAll.Location = New System.Drawing.Point(87, 360)
        Me.cmdUnselectAll.Name = "cmdUnselectAll"
        Me.cmdUnselectAll.Size = New System.Drawing.Size(75, 23)
        Me.cmdUnselectAll.TabIndex = 2
        Me.cmdUnselectAll.Text = "Unselect All"
        Me.cmdUnselectAll.UseVisualStyleBackColor = true
        '
        'cmdSelectAll
        '
        Me.cmdSelectAll.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left),System.Windows.Forms.AnchorStyles)
        Me.cmdSelectAll.Enabled = false
        Me.cmdSelectAll.Location = New System.Drawing.Point(6, 360)
        Me.cmdSelectAll.Name = "cmdSelectAll"
        Me.cmdSelectAll.Size = New System.Drawing.Size(75, 23)
        Me.cmdSelectAll.TabIndex = 1
        Me.cmdSelectAll.Text = "Select All"
        Me.cmdSelectAll.UseVisualStyleBackColor = true
        '
        'lvwItems
        '
        Me.lvwItems.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom)  _
            Or System.Windows.Forms.AnchorStyles.Left)  _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.lvwItems.CheckBoxes = true
        Me.lvwItems.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1})
        Me.lvwItems.FullRowSelect = true
        Me.lvwItems.HideSelection = false
        Me.lvwItems.Location = New System.Drawing.Point(6, 110)
        Me.lvwItems.Name = "lvwItems"
        Me.lvwItems.Size = New System.Drawing.Size(451, 244)
        Me.lvwItems.TabIndex = 0
        Me.lvwItems.UseCompatibleStateImageBehavior = false
        Me.lvwItems.View = System.Windows.Forms.View.Details
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "Log Name"
        Me.ColumnHeader1.Width = 151
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.Location = New System.Drawing.Point(400, 408)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancel.TabIndex = 1
        Me.cmdCancel.Text = "Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = true
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.cmdOK.Enabled = false
        Me.cmdOK.Location = New System.Drawing.Point(319, 408)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(75, 23)
        Me.cmdOK.TabIndex = 2
        Me.cmdOK.Text = "OK"
        Me.cmdOK.UseVisualStyleBackColor = true
        '
        'frmAddCatalogueEntry
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6!, 13!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(487, 443)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.fraMain)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"),System.Drawing.Icon)
        Me.KeyPreview = true
        Me.MaximizeBox = false
        Me.MinimizeBox = false
        Me.MinimumSize = New System.Drawing.Size(320, 320)
        Me.Name = "frmAddCatalogueEntry"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Add Catalogue Entry"
        Me.fraMain.ResumeLayout(false)
        Me.fraMain.PerformLayout
        Me.ResumeLayout(false)

End Sub
    Friend WithEvents fraMain As System.Windows.Forms.GroupBox
    Friend WithEvents cmdUnselectAll As System.Windows.Forms.Button
    Friend WithEvents cmdSelectAll As System.Windows.Forms.Button
    Friend WithEvents lvwItems As System.Windows.Forms.ListView
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents txtSQLServer As System.Windows.Forms.TextBox
    Friend WithEvents lblSQLServer As System.Windows.Forms.Label
    Friend WithEvents cmdRefresh As System.Windows.Forms.Button
    Friend WithEvents cmdBrowseSQL As System.Windows.Forms.Button
End Class
