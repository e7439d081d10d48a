' Lets the user pick logs from a SQL Server's MyriadLogging database and confirm the choice as a
' dialog result. The server's connection string is typed in or built with the SQL browser dialog.
' Refresh connects, reads every log whose requested state is not Deleted, and lists each name with
' its log ID in the item's Tag. EnableButtons is rerun after each change to the list or its
' checks, so OK is only available while at least one log is checked.
Imports System.Data.SqlClient
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Window
Imports GaldeLio.MLCore5.Catalogue

Public Class frmAddCatalogueEntry

#Region "Button Handlers"
    ''' <summary>
    ''' Select All and Unselect All are enabled whenever the list has items. OK needs a checked
    ''' item, and the loop stops at the first one it finds.
    ''' </summary>
    Private Sub EnableButtons()
        cmdSelectAll.Enabled = lvwItems.Items.Count <> 0
        cmdUnselectAll.Enabled = lvwItems.Items.Count <> 0

        Dim AnyChecked = False
        For Each Item As ListViewItem In lvwItems.Items
            If Item.Checked Then
                AnyChecked = True
                Exit For
            End If
        Next
        cmdOK.Enabled = AnyChecked
    End Sub

    Private Sub cmdSelectAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdSelectAll.Click
        For Each Item As ListViewItem In lvwItems.Items
            Item.Checked = True
        Next
        EnableButtons()
    End Sub

    Private Sub cmdUnselectAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdUnselectAll.Click
        For Each Item As ListViewItem In lvwItems.Items
            Item.Checked = False
        Next
        EnableButtons()
    End Sub

    Private Sub cmdRefresh_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdRefresh.Click
        Dim Connection As SqlConnectionStringBuilder
        Try
            Connection = New SqlConnectionStringBuilder(Me.txtSQLServer.Text)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            Exit Sub
        End Try
        ' Any catalogue in the connection string is dropped, so the connection opens on the
        ' login's default database. The query then switches to MyriadLogging itself with USE.
        If (Connection.InitialCatalog.Trim.Length > 0) Then Connection.InitialCatalog = ""

        lvwItems.Items.Clear()

        Dim FoundItems = False
        Using mySQLConn As New SqlConnection(Connection.ConnectionString)
            ' The list was just cleared, so this call disables the select buttons and OK. They
            ' stay disabled if the connection fails below.
            EnableButtons()
            Me.Cursor = Cursors.WaitCursor

            Dim ErrorText As String = ""
            ' A False result with empty ErrorText is reported as a timeout. Otherwise the returned
            ' text is shown. The cursor is reset before either message box appears.
            If Not QuickOpen(mySQLConn, 7000, ErrorText) Then
                Me.Cursor = Cursors.Default
                ' The length is used as a Boolean, so any nonzero length counts as True.
                If ErrorText.Length Then
                    ErrorText = "An error occurred while attempting to connect: " & StrDup(2, Environment.NewLine) & ErrorText
                Else
                    ErrorText = "A timeout occurred attempting to connect to the specified SQL Server."
                End If
                ' The message box is owned by a new TopMost form, which keeps it in front of other
                ' windows.
                MessageBox.Show(New Form() With {.TopMost = True}, ErrorText, My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If
            Me.Cursor = Cursors.Default

            ' Concatenating the enum inserts its underlying number into the SQL. The rows come
            ' back sorted by name.
            Dim ExecCommand = "USE MyriadLogging; SELECT [ID],[Name],[RootDirectory] FROM [Log] WHERE [RequestedState] <> " & LogState.Deleted & " ORDER BY [Name]"

            'Get the existing log ID allocations in the Catalogue (if any)
            Try
                Using mySQLCommand As New SqlCommand(ExecCommand, mySQLConn)
                    Using MyReader As SqlDataReader = mySQLCommand.ExecuteReader
                        Do While MyReader.Read
                            Dim Entry = New CatalogueEntry
                            ' Appending an empty string turns a DBNull column into an empty string
                            ' instead of raising an error.
                            Entry.ClientOverridePath = MyReader("RootDirectory") & ""
                            Entry.ConnectionStr = mySQLConn.ConnectionString
                            Entry.ID = MyReader("ID")
                            Entry.Name = MyReader("Name") & ""
                            ' The list shows the log name. The Tag keeps the numeric ID for
                            ' whoever reads the checked items.
                            Dim NewItem = New ListViewItem(Entry.Name)
                            NewItem.Tag = Entry.ID
                            lvwItems.Items.Add(NewItem)
                            FoundItems = True
                        Loop
                    End Using
                End Using
            Catch ex As SqlException
                ' For example, a server without the logging database, or a login without rights
                ' to its Log table.
                MessageBox.Show(New Form() With {.TopMost = True}, "An error occurred while reading the Logs: " & StrDup(2, Environment.NewLine) & ex.Message, My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End Try
        End Using

        ' This message appears only when the query returned no rows.
        If Not (FoundItems) Then MsgBox("The specified database does not contain any Myriad Logging Logs.", MsgBoxStyle.Information)

        EnableButtons()
    End Sub


    Private Sub txtSQLServer_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSQLServer.GotFocus
        ' SelectAll is deferred with BeginInvoke until focus handling has finished. Otherwise a
        ' mouse click into the box would replace the selection.
        Me.BeginInvoke(CType(Sub() Me.txtSQLServer.SelectAll(), MethodInvoker))
    End Sub

    Private Sub txtSQLServer_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSQLServer.TextChanged
        ' The trimmed length converts to a Boolean, so any non-blank text enables Refresh.
        Me.cmdRefresh.Enabled = txtSQLServer.Text.Trim.Length
        EnableButtons()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        ' Setting DialogResult closes the dialog when it is shown modally.
        Me.DialogResult = DialogResult.Cancel
    End Sub

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Me.DialogResult = DialogResult.OK
    End Sub

#End Region

#Region "Control Handlers"
    Private Sub lvwItems_HandleCreated(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvwItems.HandleCreated
        EnableDoubleBuffering(lvwItems, True)
    End Sub

    Private Sub lvwItems_ItemChecked(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemCheckedEventArgs) Handles lvwItems.ItemChecked
        EnableButtons()
    End Sub

    Private Sub lvwItems_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvwItems.SelectedIndexChanged

    End Sub

    Private Sub lvwItems_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvwItems.SizeChanged
        ' The single column tracks the list's width, less 21 pixels. Load calls this once to size
        ' it at startup.
        lvwItems.Columns(0).Width = lvwItems.Width - 21
    End Sub


#End Region

#Region "Form Handlers"
    Private Sub frmAddCatalogueEntry_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        ' Escape cancels the dialog the same way as the Cancel button.
        If e.KeyCode = Keys.Escape Then
            'handle ESC key and close form
            Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        End If
    End Sub

    Private Sub frmAddCatalogueEntry_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Set the column size
        lvwItems_SizeChanged(sender, e)
    End Sub

    Private Sub cmdBrowseSQL_Click(sender As Object, e As EventArgs) Handles cmdBrowseSQL.Click
        Using FrmSql = New FrmSqlBrowser
            Dim ConnSettings = New MLCore5.SQLConnSettings
            FrmSql.Icon = Me.Icon
            FrmSql.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedSingle
            ConnSettings.AdvancedSettingsString = Me.txtSQLServer.Text
            ConnSettings.SQLEnabled = True
            FrmSql.ctlConnection.ConnectionSettings = ConnSettings
            ' The browser starts from the current text. On OK, its settings are written back and
            ' the text is replaced, which raises TextChanged and refreshes the button states.
            If FrmSql.ShowDialog(Me) = DialogResult.OK Then
                FrmSql.ctlConnection.UpdateConnectionSettings()
                Me.txtSQLServer.Text = ConnSettings.AdvancedSettingsString
            End If
        End Using
    End Sub


#End Region
End Class
