' Implements the main window of a catalogue editor: it opens, lists, edits, reorders, removes and
' saves the SQL Server log entries held in an MLCore5.Catalogue, and watches the catalogue's file
' for outside changes. Every action follows the same path: it changes mCatalogue, mirrors the
' change in lvwItems, sets BeenEdited, then calls SetFormText and EnableMenusAndButtons to refresh
' the title and the enabled controls. Before each write or read, fswCatalogue is switched off. It
' is re-enabled on the file just written or read, so the form's own saves do not raise change
' prompts. At load, a background search for local SQL Server instances seeds mLastConnectionStr,
' which then supplies the suggested server for new entries.
Option Explicit On
Imports System.Data.Sql
Imports System.IO
Imports System.Threading

Public Class frmMain

    ''' <summary>
    ''' The catalogue being edited; Nothing means no catalogue is open, and most handlers test for
    ''' that before touching it.
    ''' </summary>
    Private mCatalogue As MLCore5.Catalogue

    ''' <summary>
    ''' Connection string offered as the starting point when adding entries. The background server
    ''' search fills it only while it is still empty, and each successful add replaces it with the
    ''' server text the user confirmed.
    ''' </summary>
    Private mLastConnectionStr As String = ""

    ''' <summary>
    ''' Closing is cancelled when the user answers Cancel at the save prompt or the save fails,
    ''' because CloseCatalogueFile then returns False.
    ''' </summary>
    Private Sub frmMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ___BRDebug.EnterMethod()
        If Not mCatalogue Is Nothing AndAlso mCatalogue.BeenEdited Then e.Cancel = Not CloseCatalogueFile()
        ___BRDebug.ExitMethod()
    End Sub

    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles Me.Load
        ___BRDebug.EnterMethod()
        If Not IsValidOs() Then
            MsgBox("This Operating System is not supported.", MsgBoxStyle.Critical, My.Application.Info.Title)
            Exit Sub
        End If
        ' The server search can take several seconds, so it runs on a pool thread and the window
        ' loads without waiting for it.
        ThreadPool.QueueUserWorkItem(Sub()
                                         BuildDefaultLocalSQLServerConnectionString()
                                     End Sub)
        mnuHelpAbout.Text = String.Format("About {0} {1}...", "Myriad Logging", "v5")
        SetFormText()
        ' Loading the default catalogue comes before EnableMenusAndButtons so the buttons reflect
        ' whether a catalogue was found.
        LoadDefaultCatalogue()
        EnableMenusAndButtons()
        ___BRDebug.ExitMethod()
    End Sub

    ''' <summary>
    ''' Looks for the default catalogue file on each ready fixed drive and opens the first one
    ''' found; if none exists, no catalogue is opened.
    ''' </summary>
    Private Sub LoadDefaultCatalogue()
        Dim drives As List(Of DriveInfo) = My.Computer.FileSystem.Drives.Where(Function(dr) dr.IsReady AndAlso dr.DriveType = DriveType.Fixed).ToList

        ' Drives are sorted by free space, largest first, so with C: at 50 GB and D: at 200 GB, D:
        ' is searched first and wins if both hold the file.
        drives.Sort(Function(a, b)
                        Return b.AvailableFreeSpace.CompareTo(a.AvailableFreeSpace)
                    End Function)

        For Each drive As DriveInfo In drives
            Dim DefaultCatPath As String = drive.RootDirectory.ToString
            ' A root such as "C:\" already ends with the separator and is left alone; the folder
            ' and file name are then appended beneath it.
            If Not DefaultCatPath.EndsWith(System.IO.Path.DirectorySeparatorChar) Then DefaultCatPath &= System.IO.Path.DirectorySeparatorChar
            DefaultCatPath &= "MyriadLoggingCatalogue" & System.IO.Path.DirectorySeparatorChar & "MyriadLogging5DefaultCatalogue.cat"
            If CheckFileExists(DefaultCatPath) Then
                Me.OpenCatalogueFile(DefaultCatPath)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds each entry checked in the add dialog, skipping any that would duplicate an existing ID
    ''' and server pair.
    ''' </summary>
    Private Sub cmdNew_Click(sender As Object, e As EventArgs) Handles cmdNew.Click
        ___BRDebug.EnterMethod()
        Using frm As New frmAddCatalogueEntry
            Try
                ' The suggestion keeps the other settings of the last connection string but points
                ' it at this machine's SQLExpress instance, with SQL Server authentication and a
                ' fixed user. A malformed mLastConnectionStr makes the builder throw, and the box
                ' is then left empty.
                With New SqlClient.SqlConnectionStringBuilder(mLastConnectionStr)
                    .DataSource = My.Computer.Name.ToUpper & "\SQLExpress"
                    .IntegratedSecurity = False
                    .UserID = "MyriadLoggingUser"
                    .Password = "YOUR_DB_PASSWORD"
                    frm.txtSQLServer.Text = .ToString
                End With
            Catch ex As Exception
                frm.txtSQLServer.Text = ""
            End Try

            If frm.ShowDialog(Me) = DialogResult.OK Then
                Dim refreshNeeded As Boolean
                ' Creates a catalogue if none is open, so entries always have somewhere to go.
                If mCatalogue Is Nothing Then mCatalogue = New MLCore5.Catalogue

                For Each it As ListViewItem In frm.lvwItems.Items
                    If it.Checked Then
                        Dim item As New MLCore5.Catalogue.CatalogueEntry
                        ' Val turns a non-numeric tag into 0 rather than throwing.
                        item.ID = Val(it.Tag)
                        item.Name = it.Text
                        With New SqlClient.SqlConnectionStringBuilder(frm.txtSQLServer.Text)
                            ' Every entry's connection string is forced to the same database,
                            ' whatever the dialog held.
                            .InitialCatalog = "MyriadLogging"
                            item.ConnectionStr = .ToString
                        End With
                        ' Each checked item is checked against the catalogue as it grows, so two
                        ' checked items with the same ID and server are caught: the second is
                        ' refused.
                        If LogIsAlreadyInList(item, item.ID, item.ConnectionStr) Then
                            MsgBox("This Log is already in the list.  Cannot add a Log multiple times.", MsgBoxStyle.Exclamation, My.Application.Info.Title)
                        Else
                            mCatalogue.Items.Add(item)
                            refreshNeeded = True
                            mLastConnectionStr = frm.txtSQLServer.Text
                        End If
                    End If
                Next

                ' The list is rebuilt only when at least one entry was added, so a dialog where
                ' every item was refused leaves BeenEdited unchanged.
                If refreshNeeded Then
                    ListCatalogueItems()
                    mCatalogue.BeenEdited = True
                    SetFormText()
                    EnableMenusAndButtons()
                End If
            End If
        End Using
        ___BRDebug.ExitMethod()
    End Sub

    ''' <summary>
    ''' Returns True when an entry other than item has the same ID and an equivalent connection
    ''' string. EquivalentTo compares parsed keys and values rather than raw text, so the same
    ''' settings in a different order still match. When editing, item is the entry being changed, so
    ''' it does not match itself.
    ''' </summary>
    Private Function LogIsAlreadyInList(ByRef item As MLCore5.Catalogue.CatalogueEntry, ByVal ID As Integer, ByVal Connection As String) As Boolean
        Dim ret As Boolean = False

        Dim conBuilder As New System.Data.SqlClient.SqlConnectionStringBuilder(Connection)
        For Each existing As MLCore5.Catalogue.CatalogueEntry In mCatalogue.Items
            If Not existing.Equals(item) AndAlso existing.ID = ID AndAlso New System.Data.SqlClient.SqlConnectionStringBuilder(existing.ConnectionStr).EquivalentTo(conBuilder) Then
                ret = True
                Exit For
            End If
        Next

        Return ret
    End Function

    ''' <summary>
    ''' Derives every control's enabled state from the open catalogue and the current selection; it
    ''' is called after each change so the controls never lag behind.
    ''' </summary>
    Private Sub EnableMenusAndButtons()
        ___BRDebug.EnterMethod()
        Me.mnuFileSave.Enabled = (Not mCatalogue Is Nothing AndAlso mCatalogue.BeenEdited)
        Me.mnuFileSaveAs.Enabled = (Not mCatalogue Is Nothing)
        Me.mnuFileClose.Enabled = (Not mCatalogue Is Nothing)

        Me.cmdNew.Enabled = (Not mCatalogue Is Nothing)
        ' Edit needs exactly one selected row, since cmdEdit_Click edits only the first selected
        ' item.
        Me.cmdEdit.Enabled = (Not mCatalogue Is Nothing AndAlso Not Me.lvwItems.SelectedItems Is Nothing AndAlso Me.lvwItems.SelectedItems.Count = 1)
        Me.cmdRemove.Enabled = (Not Me.lvwItems.SelectedItems Is Nothing AndAlso Me.lvwItems.SelectedItems.Count <> 0)
        Me.cmdSave.Enabled = (Not mCatalogue Is Nothing AndAlso mCatalogue.BeenEdited)

        ' Move Up and Move Down need a single selection away from the matching end. With three
        ' rows and row 2 selected, Down is disabled because 2 is not less than 3 - 1.
        Me.cmdMoveUp.Enabled = Me.lvwItems.SelectedItems.Count = 1 AndAlso Me.lvwItems.SelectedItems.Item(0).Index > 0
        Me.cmdMoveDown.Enabled = Me.lvwItems.SelectedItems.Count = 1 AndAlso Me.lvwItems.SelectedItems.Item(0).Index < Me.lvwItems.Items.Count - 1
        ___BRDebug.ExitMethod()
    End Sub

    Private Sub mnuFileOpen_Click(sender As Object, e As EventArgs) Handles mnuFileOpen.Click
        ___BRDebug.EnterMethod()
        Dim filename As String = Me.BrowseForOpenCatalogueFile
        ' The open catalogue is closed first, which offers to save its edits; Cancel keeps it open.
        If Not String.IsNullOrWhiteSpace(filename) AndAlso (mCatalogue Is Nothing OrElse CloseCatalogueFile()) Then
            Me.OpenCatalogueFile(filename)
            EnableMenusAndButtons()
        End If
        ___BRDebug.ExitMethod()
    End Sub

    ''' <summary>
    ''' Returns the chosen .cat file path, or an empty string when the dialog is cancelled or a file
    ''' with another extension is picked.
    ''' </summary>
    Private Function BrowseForOpenCatalogueFile() As String
        ___BRDebug.EnterMethod()
        Dim ret As String = ""
        Using dlg As New OpenFileDialog
            With dlg
                .AddExtension = True
                .CheckFileExists = True
                .CheckPathExists = True
                .DefaultExt = ".cat"
                ' With a catalogue open, the dialog starts in that catalogue's folder with its
                ' file name preselected.
                If String.IsNullOrWhiteSpace(Me.mCatalogue?.Filename) Then
                    .FileName = "*.cat"
                Else
                    .InitialDirectory = IO.Path.GetDirectoryName(Me.mCatalogue.Filename)
                    .FileName = IO.Path.GetFileName(Me.mCatalogue.Filename)
                End If
                .Filter = "Myriad Logging 5 Catalogue Files (*.cat)|*.cat|All Files (*.*)|*.*"
                .FilterIndex = 0
                .Multiselect = False
                .ReadOnlyChecked = False
                If .ShowDialog(Me) = System.Windows.Forms.DialogResult.OK Then
                    ' Both sides are upper-cased, so ".CAT" and ".cat" are both accepted.
                    If .FileName.ToUpper.EndsWith(".cat".ToUpper) Then
                        ret = .FileName
                    Else
                        Windows.Forms.MessageBox.Show(New Form With {.TopMost = True}, "The specified file is not a valid Catalogue.", My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    End If
                End If
            End With
        End Using
        ___BRDebug.ExitMethod()
        Return ret
    End Function

    ''' <summary>
    ''' Returns the chosen save path, or an empty string on cancel. It reads mCatalogue.Filename, so
    ''' a catalogue must be open when it is called.
    ''' </summary>
    Public Function BrowseForSaveCatalogueFile() As String
        ___BRDebug.EnterMethod()
        Dim ret As String = ""

        Using dlg As New SaveFileDialog
            With dlg
                .AddExtension = True
                .CheckPathExists = True
                .DefaultExt = ".cat"
                .FileName = "*.cat"
                ' The current file's folder and name are offered only when that file exists on
                ' disk; otherwise the dialog keeps its "*.cat" pattern.
                If CheckFileExists(mCatalogue.Filename) Then
                    .InitialDirectory = IO.Path.GetDirectoryName(mCatalogue.Filename)
                    .FileName = IO.Path.GetFileName(mCatalogue.Filename)
                End If
                .Filter = "Myriad Logging 5 Catalogue Files (*.cat)|*.cat|All Files (*.*)|*.*"
                .FilterIndex = 0
                If .ShowDialog(Me) = System.Windows.Forms.DialogResult.OK Then
                    ret = .FileName
                End If
            End With
        End Using
        ___BRDebug.ExitMethod()
        Return ret
    End Function

    ''' <summary>
    ''' Writes the catalogue to Filename and moves the watcher onto that file; it returns False for
    ''' an empty name, which is what a cancelled save dialog gives.
    ''' </summary>
    Private Function SaveCatalogueAs(ByRef Filename As String) As Boolean
        ___BRDebug.EnterMethod()
        If String.IsNullOrWhiteSpace(Filename) Then
            ___BRDebug.ExitMethod("Filename is empty")
            Return False
        End If

        ' Switched off before writing so the form's own write raises no Changed prompt. If the
        ' write fails, the watcher stays off.
        Me.fswCatalogue.EnableRaisingEvents = False

        Dim ret As Boolean
        Try
            ' Any exception thrown by Write counts as a failed save.
            ret = mCatalogue.Write(Filename)
        Catch ex As Exception
            ret = False
        End Try

        EnableMenusAndButtons()

        If ret Then
            ' The watcher's filter is the file's own name, so other catalogue files in this folder
            ' raise no events.
            Me.fswCatalogue.Path = My.Computer.FileSystem.GetParentPath(Filename)
            Me.fswCatalogue.Filter = IO.Path.GetFileName(Filename)
            Me.fswCatalogue.EnableRaisingEvents = True
        End If

        ___BRDebug.ExitMethod()
        Return ret
    End Function

    ''' <summary>
    ''' Writes the catalogue back to its current file, with the same watcher handling as
    ''' SaveCatalogueAs.
    ''' </summary>
    Private Function SaveCatalogue() As Boolean
        ___BRDebug.EnterMethod()
        Me.fswCatalogue.EnableRaisingEvents = False

        Dim ret As Boolean
        Try
            ret = mCatalogue.Write()
        Catch ex As Exception
            ret = False
        End Try

        EnableMenusAndButtons()

        ' The watcher is pointed at the file just written: opening an empty catalogue leaves it on
        ' the file opened before.
        If ret Then
            Me.fswCatalogue.Path = My.Computer.FileSystem.GetParentPath(mCatalogue.Filename)
            Me.fswCatalogue.Filter = IO.Path.GetFileName(mCatalogue.Filename)
            Me.fswCatalogue.EnableRaisingEvents = True
        End If

        ___BRDebug.ExitMethod()
        Return ret
    End Function

    ''' <summary>
    ''' Reads Filename into the catalogue and lists its entries. When the file is missing, it shows
    ''' a message and returns with the watcher off and the current catalogue unchanged.
    ''' </summary>
    Private Sub OpenCatalogueFile(ByRef Filename As String)
        ___BRDebug.EnterMethod()

        Me.fswCatalogue.EnableRaisingEvents = False

        If Not CheckFileExists(Filename) Then
            MsgBox("The file '" & Filename & "' was not found.", MsgBoxStyle.Exclamation, My.Application.Info.Title)
            ___BRDebug.ExitMethod("File " & Filename & " not found")
            Exit Sub
        End If

        ' An already open catalogue object is reused, and Read loads the new file into it.
        If mCatalogue Is Nothing Then mCatalogue = New MLCore5.Catalogue

        mCatalogue.Read(Filename)

        If mCatalogue.Items.Count = 0 Then
            MsgBox("The Catalogue was opened, but it does not contain any items.", MsgBoxStyle.Information, My.Application.Info.Title)
        End If

        ListCatalogueItems()
        SetFormText()

        ' The watcher is started only for a catalogue with entries, so an empty catalogue is not
        ' watched.
        If mCatalogue.Items.Count <> 0 Then
            Me.fswCatalogue.Path = My.Computer.FileSystem.GetParentPath(mCatalogue.Filename)
            Me.fswCatalogue.Filter = IO.Path.GetFileName(mCatalogue.Filename)
            ' Renames, folder changes and writes all raise events, which feed the Changed, Deleted
            ' and Renamed handlers.
            Me.fswCatalogue.NotifyFilter = IO.NotifyFilters.FileName Or IO.NotifyFilters.DirectoryName Or IO.NotifyFilters.LastWrite
            Me.fswCatalogue.EnableRaisingEvents = True
        End If

        ___BRDebug.ExitMethod()
    End Sub

    ''' <summary>
    ''' Rebuilds the list view from mCatalogue.Items in catalogue order, so list indexes match
    ''' catalogue indexes for MoveItem.
    ''' </summary>
    Private Sub ListCatalogueItems()
        ___BRDebug.EnterMethod()
        Dim CatalogueEntryCount As Integer = 0

        Me.lvwItems.Items.Clear()

        For Each item As MLCore5.Catalogue.CatalogueEntry In mCatalogue.Items
            ' Column 0 holds only image 0; sub-items 1 to 3 hold the name, the short connection
            ' string and the ID, and the edit and remove handlers read them by those indexes.
            Dim LVI As New ListViewItem("", 0)

            LVI.UseItemStyleForSubItems = True

            With LVI.SubItems
                .Add(item.Name)
                .Add(item.ConnectionStrShort)
                .Add(item.ID.ToString)
            End With

            CatalogueEntryCount += 1
            ' Entries past the first 1000 are shown in grey with a tooltip; the 1001st entry is
            ' the first to be greyed.
            If CatalogueEntryCount > 1000 Then
                LVI.ForeColor = Color.Gray
                LVI.ToolTipText = String.Format("Catalogues cannot contain more than {0} items", 1000)
            End If

            Me.lvwItems.Items.Add(LVI)
            ' The Tag links each row to its catalogue entry; edit and remove find the entry
            ' through it.
            LVI.Tag = item
        Next
        ___BRDebug.ExitMethod()
    End Sub

    ''' <summary>
    ''' The title shows the file path, or [Untitled] for a catalogue never saved, followed by " *"
    ''' while there are unsaved edits.
    ''' </summary>
    Private Sub SetFormText()
        ___BRDebug.EnterMethod()
        Text = "GaldeLio Myriad Logging v5 Catalogue Editor"
        If Not mCatalogue Is Nothing Then
            If mCatalogue.Filename.Trim.Length = 0 Then
                Text &= " [Untitled]"
            Else
                Text &= " [" & mCatalogue.Filename & "]"
            End If
            If mCatalogue.BeenEdited Then Text &= " *"
        End If
        ___BRDebug.ExitMethod()
    End Sub

    ''' <summary>
    ''' Edits the first selected entry through frmEdit and writes the result back to the entry and
    ''' its row only when no duplicate would result.
    ''' </summary>
    Private Sub cmdEdit_Click(sender As Object, e As EventArgs) Handles cmdEdit.Click
        ___BRDebug.EnterMethod()
        If Me.lvwItems.SelectedItems Is Nothing OrElse Me.lvwItems.SelectedItems.Count = 0 Then
            ___BRDebug.ExitMethod("No item selected")
            Exit Sub
        End If

        Dim CatEntry As MLCore5.Catalogue.CatalogueEntry = TryCast(lvwItems.SelectedItems.Item(0).Tag, MLCore5.Catalogue.CatalogueEntry)
        If CatEntry Is Nothing Then
            ___BRDebug.ExitMethod("Selected item has no Catalogue Entry Tag")
            Exit Sub
        End If

        Using frm As New frmEdit
            ' The dialog edits a copy, so a cancelled or refused edit leaves the entry as it was.
            frm.CatalogueEntry = New MLCore5.Catalogue.CatalogueEntry(CatEntry.ID, CatEntry.Name, CatEntry.ConnectionStr) With {.ClientOverridePath = CatEntry.ClientOverridePath, .UseClientOverridePath = CatEntry.UseClientOverridePath}
            If frm.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                Dim Edited As MLCore5.Catalogue.CatalogueEntry = frm.CatalogueEntry
                ' The ID is taken from the dialog's text box through Val, so non-numeric text
                ' becomes 0.
                Edited.ID = Val(frm.txtID.Text)
                ' As when adding, the database name is forced onto the edited connection string.
                With New System.Data.SqlClient.SqlConnectionStringBuilder(Edited.ConnectionStr)
                    .InitialCatalog = "MyriadLogging"
                    Edited.ConnectionStr = .ToString
                End With
                ' The check runs on the edited copy, and the entry itself is excluded from the
                ' comparison.
                If LogIsAlreadyInList(CatEntry, Edited.ID, Edited.ConnectionStr) Then
                    MsgBox("This change cannot be made as it would create duplicate Logs in the list.  Cannot add a Log multiple times.", MsgBoxStyle.Exclamation, My.Application.Info.Title)
                Else
                    ' The edited values are copied onto the original object, so the Tag and the
                    ' catalogue still refer to the same entry.
                    CatEntry.ID = Edited.ID
                    CatEntry.Name = Edited.Name
                    CatEntry.ConnectionStr = Edited.ConnectionStr
                    CatEntry.UseClientOverridePath = Edited.UseClientOverridePath
                    CatEntry.ClientOverridePath = Edited.ClientOverridePath
                    ' Only the selected row is updated, rather than the whole list being rebuilt,
                    ' so the selection and scroll position stay as they were.
                    With lvwItems.SelectedItems.Item(0)
                        .SubItems.Item(1).Text = CatEntry.Name
                        .SubItems.Item(2).Text = CatEntry.ConnectionStrShort
                        .SubItems.Item(3).Text = CatEntry.ID
                    End With
                    mCatalogue.BeenEdited = True
                    SetFormText()
                    EnableMenusAndButtons()
                End If
            End If
        End Using

        ___BRDebug.ExitMethod()
    End Sub

    ''' <summary>
    ''' Closes the open catalogue after offering to save unsaved edits. It returns False, leaving
    ''' everything open, when the user cancels or the save fails. Callers use that result to decide
    ''' whether to go on.
    ''' </summary>
    Private Function CloseCatalogueFile() As Boolean
        ___BRDebug.EnterMethod()
        If Not mCatalogue Is Nothing AndAlso mCatalogue.BeenEdited Then
            Select Case MsgBox("The current Catalogue has been edited.  Do you want to save the changes ?", MsgBoxStyle.Question Or MsgBoxStyle.YesNoCancel, My.Application.Info.Title)
                Case MsgBoxResult.Yes
                    ' An untitled catalogue has no file yet, so Yes goes through the save dialog;
                    ' cancelling that dialog gives an empty name, SaveCatalogueAs returns False,
                    ' and the close is abandoned.
                    If mCatalogue.Filename.Trim.Length = 0 Then
                        Dim filename As String = BrowseForSaveCatalogueFile()
                        If Not SaveCatalogueAs(filename) Then
                            ___BRDebug.ExitMethod("Save Catalogue As failed")
                            Return False
                        End If
                    Else
                        If Not SaveCatalogue() Then
                            ___BRDebug.ExitMethod("Save catalogue failed")
                            Return False
                        End If
                    End If
                Case MsgBoxResult.No
                    'NOOP
                Case MsgBoxResult.Cancel
                    ___BRDebug.ExitMethod("Cancel selected")
                    Return False
            End Select
        End If

        ' The watcher is stopped before the catalogue is dropped, so no file event arrives for a
        ' catalogue that is no longer there.
        Me.fswCatalogue.EnableRaisingEvents = False

        mCatalogue = Nothing
        Me.lvwItems.Items.Clear()
        SetFormText()
        EnableMenusAndButtons()

        ___BRDebug.ExitMethod()
        Return True
    End Function

    Private Sub mnuFileClose_Click(sender As Object, e As EventArgs) Handles mnuFileClose.Click
        ___BRDebug.EnterMethod()
        CloseCatalogueFile()
        ___BRDebug.ExitMethod()
    End Sub

    Private Sub lvwItems_Click(sender As Object, e As EventArgs) Handles lvwItems.Click
        ___BRDebug.EnterMethod()
        EnableMenusAndButtons()
        ___BRDebug.ExitMethod()
    End Sub

    ''' <summary>
    ''' Double buffering is turned on once the list has a window handle.
    ''' </summary>
    Private Sub lvwItems_HandleCreated(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvwItems.HandleCreated
        EnableDoubleBuffering(lvwItems, True)
    End Sub

    ''' <summary>
    ''' Columns 0 and 3 are fixed, and the width left after 24, 60 and a further 21 is split 30/70.
    ''' A 505-pixel list gives W = 400, so the name column is 120 and the connection column 280. On
    ''' Error Resume Next lets each remaining line run even when one fails.
    ''' </summary>
    Private Sub lvwItems_Layout(sender As Object, e As LayoutEventArgs) Handles lvwItems.Layout
        On Error Resume Next
        Dim W As Integer = lvwItems.Width - 24 - 60 - 21
        With lvwItems
            .Columns.Item(0).Width = 24
            .Columns.Item(1).Width = W * 0.3
            .Columns.Item(2).Width = W * 0.7
            .Columns.Item(3).Width = 60
        End With
    End Sub

    ''' <summary>
    ''' A left double-click on a row opens the editor; double-clicking empty space does nothing.
    ''' </summary>
    Private Sub lvwItems_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles lvwItems.MouseDoubleClick
        ___BRDebug.EnterMethod()
        If e.Button = Windows.Forms.MouseButtons.Left AndAlso Me.lvwItems.HitTest(e.Location).Item IsNot Nothing Then cmdEdit_Click(sender, EventArgs.Empty)
        ___BRDebug.ExitMethod()
    End Sub

    Private Sub lvwItems_MouseDown(sender As Object, e As MouseEventArgs) Handles lvwItems.MouseDown
        ___BRDebug.EnterMethod()
        EnableMenusAndButtons()
        ___BRDebug.ExitMethod()
    End Sub

    ''' <summary>
    ''' Removes every selected entry after one confirmation, then restores the grey marking's count.
    ''' </summary>
    Private Sub cmdRemove_Click(sender As Object, e As EventArgs) Handles cmdRemove.Click
        ___BRDebug.EnterMethod()
        If mCatalogue Is Nothing OrElse Me.lvwItems.SelectedItems Is Nothing OrElse Me.lvwItems.SelectedItems.Count = 0 Then
            EnableMenusAndButtons()
            ___BRDebug.ExitMethod("Empty catalogue or no selected items")
            Exit Sub
        End If

        Dim Msg As String
        If Me.lvwItems.SelectedItems.Count = 1 Then
            Msg = "Remove '" & Me.lvwItems.SelectedItems.Item(0).SubItems.Item(1).Text & "' from this Catalogue ?"
        Else
            Msg = "Remove the " & Me.lvwItems.SelectedItems.Count & " selected items from this Catalogue ?"
        End If

        ' DefaultButton2 makes No the default answer, so pressing Enter does not remove anything.
        If MsgBox(Msg, MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.DefaultButton2, My.Application.Info.Title) <> MsgBoxResult.Yes Then
            ___BRDebug.ExitMethod()
            Exit Sub
        End If

        ' Removing a row also removes it from SelectedItems, so the loop walks from the last index
        ' down. With three selected rows it visits 2, 1 and 0, and each index is still valid when
        ' it is reached.
        For ItemIndex As Integer = Me.lvwItems.SelectedItems.Count - 1 To 0 Step -1
            If Me.lvwItems.SelectedItems.Item(ItemIndex).Selected Then
                Dim CatEntry As MLCore5.Catalogue.CatalogueEntry = TryCast(Me.lvwItems.SelectedItems.Item(ItemIndex).Tag, MLCore5.Catalogue.CatalogueEntry)
                mCatalogue.Items.Remove(CatEntry)
                Me.lvwItems.Items.Remove(Me.lvwItems.SelectedItems.Item(ItemIndex))
            End If
        Next
        mCatalogue.BeenEdited = True

        ' After removal the list may hold 1000 or fewer rows, so grey rows among the first 1000
        ' are returned to black.
        Dim CatalogueEntryCount As Integer = 0
        For Each LVI As ListViewItem In Me.lvwItems.Items
            If LVI.ForeColor = Color.Gray Then LVI.ForeColor = Color.Black
            CatalogueEntryCount += 1
            If CatalogueEntryCount = 1000 Then Exit For
        Next

        SetFormText()
        EnableMenusAndButtons()

        ___BRDebug.ExitMethod()
    End Sub

    ''' <summary>
    ''' Starts a new untitled catalogue once the open one, if any, closes; Cancel at the save prompt
    ''' keeps the current one.
    ''' </summary>
    Private Sub mnuFileNew_Click(sender As Object, e As EventArgs) Handles mnuFileNew.Click
        ___BRDebug.EnterMethod()
        If Not mCatalogue Is Nothing Then
            If Not CloseCatalogueFile() Then
                ___BRDebug.ExitMethod("Close Catalogue failed")
                Exit Sub
            End If
        End If
        mCatalogue = New MLCore5.Catalogue
        SetFormText()
        EnableMenusAndButtons()
        ___BRDebug.ExitMethod()
    End Sub

    Private Sub mnuFileSaveAs_Click(sender As Object, e As EventArgs) Handles mnuFileSaveAs.Click
        ___BRDebug.EnterMethod()
        ' A cancelled dialog returns an empty name, SaveCatalogueAs returns False, and the edited
        ' flag and title stay as they were.
        Dim filename As String = BrowseForSaveCatalogueFile()
        If SaveCatalogueAs(filename) Then
            mCatalogue.BeenEdited = False
            SetFormText()
            EnableMenusAndButtons()
        End If
        ___BRDebug.ExitMethod()
    End Sub

    Private Sub mnuHelpAbout_Click(sender As Object, e As EventArgs) Handles mnuHelpAbout.Click
        ___BRDebug.EnterMethod()
        Using frm As New frmAbout
            frm.Icon = Icon
            frm.ShowDialog(Me)
        End Using
        ___BRDebug.ExitMethod()
    End Sub

    ''' <summary>
    ''' Runs on a pool thread at load. It asks SqlDataSourceEnumerator for the visible SQL Server
    ''' instances and builds an integrated-security connection string for the first local one.
    ''' </summary>
    Private Sub BuildDefaultLocalSQLServerConnectionString()
        ___BRDebug.EnterMethod()
        Dim DataTable As Data.DataTable = Nothing
            Try
                Dim mreDone As New Threading.ManualResetEvent(False)

                Dim instanceEnumerator As SqlDataSourceEnumerator = SqlDataSourceEnumerator.Instance

                ' The enumeration runs on its own lowest-priority background thread. A background
                ' thread does not keep the process alive if the window closes while the search is
                ' still going.
                Dim t As New Threading.Thread(
                    Sub()
                        ___BRDebug.Append("Enter Enumerate SQL Servers")
                        Try
                            DataTable = instanceEnumerator.GetDataSources()
                        Catch ex As Exception
                            ' Where no server browsing is available (e.g. under Mono), the search finds nothing.
                            ___BRDebug.Append("ERROR: " & ex.Message)
                            DataTable = New Data.DataTable
                        End Try
                        mreDone.Set()
                        ___BRDebug.Append("Exit Enumerate SQL Servers")
                    End Sub)

                t.IsBackground = True
                t.Priority = Threading.ThreadPriority.Lowest
                t.Start()

                ___BRDebug.Append("Waiting for enumeration thread...")

                ' Waits in 500 ms slices until the enumeration thread signals mreDone.
                Do Until mreDone.WaitOne(500)
                    Application.DoEvents()
                Loop

                ___BRDebug.Append("Found " & DataTable.Rows.Count & " instances")

                For c As Integer = 0 To DataTable.Rows.Count - 1
                    ' A row counts as local when its ServerName equals this machine's name,
                    ' ignoring case, or ends with \SQLEXPRESS.
                    If DataTable.Rows(c).Item("ServerName").ToString.ToUpper = My.Computer.Name.ToUpper OrElse DataTable.Rows(c).Item("ServerName").ToString.ToUpper.EndsWith("\SQLEXPRESS") Then
                        With New SqlClient.SqlConnectionStringBuilder
                            .IntegratedSecurity = True

                            .DataSource = DataTable.Rows(c).Item("ServerName")
                            .PersistSecurityInfo = False

                            ' Only the first matching row is used, and only while
                            ' mLastConnectionStr is still empty, so a server the user has already
                            ' confirmed is never replaced.
                            If String.IsNullOrWhiteSpace(mLastConnectionStr) Then
                                mLastConnectionStr = .ConnectionString & ";"
                                ___BRDebug.Append("Built: " & mLastConnectionStr)
                            End If
                        End With
                    End If
                Next
            Catch ex As Exception
                ___BRDebug.Append("ERROR: " & ex.Message)
            End Try
        DataTable?.Dispose()
        ___BRDebug.ExitMethod()
    End Sub

    ''' <summary>
    ''' The toolbar Save goes to Save As when the catalogue has no file on disk yet. It reads
    ''' mCatalogue.Filename, which is safe to do only because the button is enabled only while a
    ''' catalogue is open.
    ''' </summary>
    Private Sub cmdSave_Click(sender As Object, e As EventArgs) Handles cmdSave.Click
        If CheckFileExists(mCatalogue.Filename) Then
            Me.mnuFileSave_Click(sender, e)
        Else
            Me.mnuFileSaveAs_Click(sender, e)
        End If
    End Sub

    ''' <summary>
    ''' Saves to the existing file, or asks for a name when there is none. Errors are reported
    ''' rather than thrown, and the title and buttons are refreshed either way.
    ''' </summary>
    Private Sub mnuFileSave_Click(sender As Object, e As EventArgs) Handles mnuFileSave.Click
        If mCatalogue Is Nothing Then Exit Sub
        Try
            If CheckFileExists(mCatalogue.Filename) Then
                SaveCatalogue()
            Else
                SaveCatalogueAs(BrowseForSaveCatalogueFile())
            End If
        Catch ex As Exception
            ___BRDebug.ReportError("saving the Catalogue", ex)
        End Try
        SetFormText()
        EnableMenusAndButtons()
    End Sub

    Private Sub lvwItems_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lvwItems.SelectedIndexChanged
        EnableMenusAndButtons()
    End Sub

    ''' <summary>
    ''' Moves the selected entry one place up. The catalogue is moved first, so if MoveItem throws,
    ''' the list view is left untouched and the two stay in the same order.
    ''' </summary>
    Private Sub cmdMoveUp_Click(sender As Object, e As EventArgs) Handles cmdMoveUp.Click
        Dim oldPosition As Integer
        Dim LVI As ListViewItem = Me.lvwItems.SelectedItems.Item(0)
        oldPosition = LVI.Index
        Try
            mCatalogue.MoveItem(oldPosition, oldPosition - 1)

            Me.lvwItems.Items.Remove(LVI)
            ' The row is reinserted at its old index minus one; at index 3 it goes to 2. The
            ' button is disabled at index 0, so the target is never negative.
            Me.lvwItems.Items.Insert(oldPosition - 1, LVI)

            EnableMenusAndButtons()
            mCatalogue.BeenEdited = True
            SetFormText()
        Catch ex As Exception
            ___BRDebug.ReportError("moving the Catalogue Entry", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The mirror of cmdMoveUp_Click; the button is disabled on the last row, so oldPosition + 1 is
    ''' always in range.
    ''' </summary>
    Private Sub cmdMoveDown_Click(sender As Object, e As EventArgs) Handles cmdMoveDown.Click
        Dim oldPosition As Integer
        Dim LVI As ListViewItem = Me.lvwItems.SelectedItems.Item(0)
        oldPosition = LVI.Index
        Try
            mCatalogue.MoveItem(oldPosition, oldPosition + 1)

            Me.lvwItems.Items.Remove(LVI)
            Me.lvwItems.Items.Insert(oldPosition + 1, LVI)

            EnableMenusAndButtons()
            mCatalogue.BeenEdited = True
            SetFormText()
        Catch ex As Exception
            ___BRDebug.ReportError("moving the Catalogue Entry", ex)
        End Try
    End Sub

    Private Sub mnuExit_Click(sender As Object, e As EventArgs) Handles mnuExit.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Offers to reload the catalogue when its file is written by another program. One write can
    ''' raise several Changed events, so the Static flag makes any event that arrives while the
    ''' prompt is showing return at once.
    ''' </summary>
    Private Sub fswCatalogue_Changed(sender As Object, e As IO.FileSystemEventArgs) Handles fswCatalogue.Changed
        Static bAlreadyHere As Boolean = False
        If bAlreadyHere Then Exit Sub
        bAlreadyHere = True

        Dim openEditFormCount As Integer = My.Application.OpenForms.OfType(Of frmEdit).Count
        Dim msg As String = String.Format("The current Catalogue file {0} has been modified by another program.{1}{2}Do you want to reload it?", mCatalogue.Filename, Environment.NewLine, Environment.NewLine)
        ' openEditFormCount is an Integer used as a condition, so any open frmEdit counts as a
        ' change that a reload would lose.
        If mCatalogue.BeenEdited Or openEditFormCount Then
            msg &= String.Format("{0}{1}If you click Yes, you will lose any unsaved changes.", Environment.NewLine, Environment.NewLine)
        End If

        Select Case MsgBox(msg, MsgBoxStyle.Question Or MsgBoxStyle.YesNo, My.Application.Info.Title)
            Case MsgBoxResult.Yes
                ' Open edit dialogs are closed before the reload, so none of them goes on editing
                ' an entry from the old contents.
                If openEditFormCount Then
                    For Each frm As frmEdit In My.Application.OpenForms.OfType(Of frmEdit)
                        frm.Close()
                    Next
                End If
                ' Reloads the file that raised the event, which is the open catalogue's file.
                OpenCatalogueFile(e.FullPath)
            Case MsgBoxResult.No
                'NOOP
        End Select
        bAlreadyHere = False
    End Sub

    ''' <summary>
    ''' Answering Yes unloads the catalogue through CloseCatalogueFile, which can still offer to
    ''' save unsaved edits; No keeps it in memory.
    ''' </summary>
    Private Sub fswCatalogue_Deleted(sender As Object, e As IO.FileSystemEventArgs) Handles fswCatalogue.Deleted
        If MsgBox(String.Format("The current Catalogue file {0} has been deleted by another program.{1}{2}Do you want to unload it?", mCatalogue.Filename, Environment.NewLine, Environment.NewLine), MsgBoxStyle.Question Or MsgBoxStyle.YesNo, My.Application.Info.Title) = MsgBoxResult.Yes Then
            CloseCatalogueFile()
        End If
    End Sub

    Private Sub fswCatalogue_Renamed(sender As Object, e As IO.RenamedEventArgs) Handles fswCatalogue.Renamed
        ' Another file renamed to the open file's name is not the open catalogue renamed.
        If Not String.Equals(e.OldFullPath, mCatalogue.Filename, StringComparison.OrdinalIgnoreCase) Then Exit Sub
        If MsgBox(String.Format("The current Catalogue file {0} has been renamed by another program to {1}.{2}{3}Do you want to reload it?", mCatalogue.Filename, e.FullPath, Environment.NewLine, Environment.NewLine), MsgBoxStyle.Question Or MsgBoxStyle.YesNo, My.Application.Info.Title) = MsgBoxResult.Yes Then
            ' Unsaved edits are first written to the new path, so the reload does not discard
            ' them.
            If mCatalogue.BeenEdited Then
                SaveCatalogueAs(e.FullPath)
            End If
            ' Cancel at the save prompt keeps the catalogue as it is.
            If CloseCatalogueFile() Then OpenCatalogueFile(e.FullPath)
        End If
    End Sub

    ''' <summary>
    ''' Enter on the list acts as Edit, but only when the Edit button is enabled, that is with
    ''' exactly one row selected.
    ''' </summary>
    Private Sub lvwItems_KeyDown(sender As Object, e As KeyEventArgs) Handles lvwItems.KeyDown
        If e.KeyCode = Keys.Enter Then
            If cmdEdit.Enabled Then cmdEdit_Click(cmdEdit, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' The Integer count is used as a condition: when the list has any rows, the first is selected
    ''' and the list takes focus so the keyboard works at once.
    ''' </summary>
    Private Sub frmMain_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        If Me.lvwItems.Items.Count Then
            Me.lvwItems.Items.Item(0).Selected = True
            Me.lvwItems.Focus()
        End If
    End Sub
End Class
