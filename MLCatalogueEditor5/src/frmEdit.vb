' A modal dialog for editing one catalogue entry. Assigning CatalogueEntry loads the entry into
' the controls. OK validates the controls and writes them back to that same entry, so an entry
' must be assigned before OK is pressed. Cancel or Escape closes the dialog without copying the
' form's values. The ID box is validated but is never copied back into the entry.
Imports GaldeLio.MLCore5

Public Class frmEdit
  Property Catalogue As Catalogue
  Private mItem As Catalogue.CatalogueEntry
  ''' <summary>
  ''' Access the current CatalogueEntry being edited by the form
  ''' </summary>
  Public Property CatalogueEntry() As Catalogue.CatalogueEntry
    Get
      Return mItem
    End Get
    Set(ByVal Value As Catalogue.CatalogueEntry)
      Me.mItem = Value
      ' Assigning Nothing blanks every control, so the form can be reset.
      If (mItem Is Nothing) Then
        txtID.Text = ""
        txtName.Text = ""
        txtSQLConnection.Text = ""
        chkClientOverride.Checked = False

      Else
        txtID.Text = mItem.ID
        txtName.Text = mItem.Name
        txtSQLConnection.Text = mItem.ConnectionStr
        chkClientOverride.Checked = mItem.UseClientOverridePath

        ' A blank override path unchecks the box. The handler is then called directly, because
        ' CheckedChanged does not fire if the box was already unchecked, and the path box must
        ' still end up disabled.
        If (String.IsNullOrWhiteSpace(mItem.ClientOverridePath)) Then
          chkClientOverride.Checked = False

          chkClientOverride_CheckedChanged(chkClientOverride, EventArgs.Empty)
          ' This writes a default path straight into the entry before OK, so it stays even if the
          ' dialog is cancelled. Val gives 0 for a non-numeric ID.
          Me.mItem.ClientOverridePath = Catalogue.GetLogRootDirectory(mItem.ConnectionStr, Val(txtID.Text))

        End If
        txtOverridePath.Text = mItem.ClientOverridePath
      End If
    End Set
  End Property


  Private Sub txtID_GotFocus(sender As Object, e As System.EventArgs) Handles txtID.GotFocus
    ' Selecting is deferred until focus handling finishes; otherwise a mouse click would place the
    ' caret and drop the selection.
    BeginInvoke(Sub()
                  txtID.SelectAll()
                End Sub)
  End Sub

  Private Sub txtName_GotFocus(sender As Object, e As System.EventArgs) Handles txtName.GotFocus
    BeginInvoke(Sub()
                  txtName.SelectAll()
                End Sub)
  End Sub

  Private Sub txtSQLConnection_GotFocus(sender As Object, e As System.EventArgs) Handles txtSQLConnection.GotFocus
    BeginInvoke(Sub()
                  txtSQLConnection.SelectAll()
                End Sub)
  End Sub

  Private Sub cmdOK_Click(sender As Object, e As System.EventArgs) Handles cmdOK.Click

    ' Val reads only a leading number, so "abc" gives 0 and is rejected, while "12abc" gives 12
    ' and passes.
    If Val(txtID.Text) <= 0 Then
      MsgBox("ID must be a number greater than zero.", MsgBoxStyle.Exclamation)
      Return
    End If
    If txtName.Text.Trim.Length = 0 Then
      MsgBox("Name cannot be blank.", MsgBoxStyle.Exclamation)
      Return
    End If
    If txtSQLConnection.Text.Trim.Length = 0 Then
      MsgBox("SQL Connection cannot be blank.", MsgBoxStyle.Exclamation)
      Return
    End If

    mItem.Name = txtName.Text
    mItem.ConnectionStr = txtSQLConnection.Text

    mItem.UseClientOverridePath = chkClientOverride.Checked
    mItem.ClientOverridePath = txtOverridePath.Text

    ' Setting DialogResult on a modal form closes it.
    DialogResult = System.Windows.Forms.DialogResult.OK
  End Sub


  Private Sub cmdCancel_Click(sender As Object, e As System.EventArgs) Handles cmdCancel.Click
    DialogResult = System.Windows.Forms.DialogResult.Cancel

  End Sub

  Private Sub frmEdit_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
    If e.KeyCode = Keys.Escape Then
      DialogResult = System.Windows.Forms.DialogResult.Cancel
    End If
  End Sub

  Private Sub cmdBrowseSQL_Click(sender As System.Object, e As System.EventArgs) Handles cmdBrowseSQL.Click
    Using FrmSql As New FrmSqlBrowser
      Dim sqlconnsettings As New SQLConnSettings()
      FrmSql.Icon = Me.Icon
      FrmSql.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedSingle
      ' The browser starts from the entry's stored string, not from any unsaved text in the box.
      sqlconnsettings.AdvancedSettingsString = Me.mItem.ConnectionStr
      sqlconnsettings.SQLEnabled = True
      FrmSql.ctlConnection.ConnectionSettings = sqlconnsettings
      If (FrmSql.ShowDialog(Me) = DialogResult.OK) Then
        FrmSql.ctlConnection.UpdateConnectionSettings()
        ' Only the text box changes here; the entry is updated when OK is pressed.
        Me.txtSQLConnection.Text = sqlconnsettings.AdvancedSettingsString
      End If
    End Using
  End Sub

  Private Sub chkClientOverride_CheckedChanged(sender As Object, e As EventArgs) Handles chkClientOverride.CheckedChanged
    txtOverridePath.Enabled = chkClientOverride.Checked
  End Sub
End Class
