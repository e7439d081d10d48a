Imports System.Data.SqlClient
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports GaldeLio.MLCore5
Imports Xunit

''' <summary>
''' The catalogue editor (006, MLCatalogueEditor5.exe) driven through its own forms under Xvfb, against the SQL
''' Server stand-in that .ci/run starts. The editor's forms are reached by name, as its frmMain shares its name
''' with the user interface's.
''' </summary>
Public Class CatalogueEditorTests

    Private Shared ReadOnly Server As String = $"Data Source=127.0.0.1,{SqlPort};User ID=MyriadLoggingUser;Password=YOUR_DB_PASSWORD"
    ''' <summary>
    ''' Shared, so the editor assembly is loaded the first time the class is used and then reused by
    ''' every test; its forms are created from it with Activator.CreateInstance, by full type name.
    ''' </summary>
    Private Shared ReadOnly Editor As Assembly = Assembly.LoadFrom(Path.Combine(Folder, "MLCatalogueEditor5.exe"))

    ''' <summary>
    ''' Searches the whole control tree, nested containers included, and takes the first match.
    ''' First throws when no control has that name, and CType throws when the match is of another
    ''' type, so a renamed control fails the test at once.
    ''' </summary>
    Private Shared Function Find(Of T As Control)(form As Form, name As String) As T
        Return CType(form.Controls.Find(name, True).First, T)
    End Function

    ''' <summary>
    ''' Sets Selected on every item, true only for the given index, so exactly one row is selected
    ''' afterwards; an index out of range leaves none selected.
    ''' </summary>
    Private Shared Sub SelectRow(list As ListView, row As Integer)
        list.Items.Cast(Of ListViewItem).ToList.ForEach(Sub(i) i.Selected = (i.Index = row))
    End Sub

    ''' <summary>
    ''' Runs the action on the form of that name (or type name) as soon as a modal loop shows it.
    ''' </summary>
    Private Shared Function WhenShown(name As String, action As Action(Of Form)) As Timer
        ' Polls the open forms every 50 ms. A Windows Forms timer ticks on the UI thread, so it
        ' also fires inside the message loop that ShowDialog or MessageBox.Show runs, which lets
        ' the test act on a dialog that is blocking the calling code.
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   ' Only visible forms count, so a form that is built but not yet
                                   ' shown is skipped; the first form matching either its Name or
                                   ' its type name wins.
                                   Dim form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Visible AndAlso (f.Name = name OrElse f.GetType.Name = name))
                                   If form Is Nothing Then Exit Sub
                                   ' Stopped before the action runs because the action usually
                                   ' closes the dialog or opens another modal loop, and a timer
                                   ' still running would tick inside that loop and run the action
                                   ' a second time.
                                   timer.Stop()
                                   action(form)
                               End Sub
        timer.Start()
        ' Returned so that a caller can dispose it, as a Using block does, to end the polling when
        ' no matching form ever appears; otherwise it keeps ticking.
        Return timer
    End Function

    ''' <summary>
    ''' Answers the next message box, keeping its text.
    ''' </summary>
    Private Shared Function AnswerMessage(answer As DialogResult, texts As List(Of String)) As Timer
        ' The message box is found by its form type's name, and its text is read through
        ' reflection from the non-public msgbox_text field. If that field is absent, GetField
        ' returns Nothing and GetValue throws.
        Return WhenShown("MessageBoxForm", Sub(box)
                                               texts.Add(CStr(box.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
                                               ' Setting DialogResult on a modal form closes it,
                                               ' and that value becomes MessageBox.Show's result.
                                               ' The text is added first, so it is already in the
                                               ' list when the Show call returns.
                                               box.DialogResult = answer
                                           End Sub)
    End Function

    ''' <summary>
    ''' Writes a catalogue file holding the given entries, then builds the editor's main form and
    ''' loads that file by calling its private methods, as the File menu would, so no file dialog
    ''' has to be driven.
    ''' </summary>
    Private Shared Function OpenEditor(entries As IEnumerable(Of Catalogue.CatalogueEntry), catFile As String) As Form
        Dim cat As New Catalogue
        entries.ToList.ForEach(AddressOf cat.Items.Add)
        cat.Write(catFile)
        ' Created by full type name from the loaded assembly.
        Dim main = CType(Activator.CreateInstance(Editor.GetType("GaldeLio.frmMain")), Form)
        ' Shown non-modally, so this thread keeps running and any later dialogs have to be driven
        ' by WhenShown timers.
        main.Show()
        ' As File > Open does once its dialog has given the file name.
        main.GetType.GetMethod("OpenCatalogueFile", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(main, {catFile})
        ' Without this step the buttons could stay disabled, and PerformClick does nothing on a
        ' disabled button, so the clicks in the tests would be lost without any error.
        main.GetType.GetMethod("EnableMenusAndButtons", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(main, Nothing)
        Return main
    End Function

    <Fact>
    Public Sub EditorAddsEditsMovesRemovesAndSavesEntries()
        ' A random 32-hex-digit name keeps this run's logs apart from rows that other tests or
        ' runs leave in the shared database; the add dialog's list is later filtered by this
        ' prefix.
        Dim name = Guid.NewGuid.ToString("N")
        ' Two logs to add (one without a root directory) and a deleted one that the list leaves out.
        Using conn As New SqlConnection(Server & ";Initial Catalog=MyriadLogging"), cmd As New SqlCommand("INSERT INTO [Log] ([Name],[RootDirectory],[RequestedState]) VALUES (@Name, @Root, @State)", conn)
            ' Three rows are inserted. Only C has requested state 2, and C is the one the add
            ' dialog is expected to leave out.
            conn.Open()
            For Each log In {(" A", "/logs/a", 1), (" B", Nothing, 0), (" C", "/logs/c", 2)}
                ' The command is reused for every row, so its parameters are cleared each pass;
                ' adding them again without clearing would give duplicate names.
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@Name", name & log.Item1)
                ' A Nothing root becomes DBNull so that the column gets SQL NULL. AddWithValue
                ' with Nothing would leave the parameter with no value.
                cmd.Parameters.AddWithValue("@Root", If(log.Item2, CObj(DBNull.Value)))
                cmd.Parameters.AddWithValue("@State", log.Item3)
                cmd.ExecuteNonQuery()
            Next
        End Using
        ' These are filled by timer callbacks inside modal loops and read after the clicks that
        ' opened those loops have returned.
        Dim listed As New List(Of String), browsed As String = Nothing, messages As New List(Of String)
        ' Only arms a timer. The add dialog opens when cmdNew is clicked afterwards, and the
        ' callback runs inside that dialog's modal loop.
        Dim addLogs = Sub(names As String())
                          WhenShown("frmAddCatalogueEntry", Sub(add)
                                                                Find(Of TextBox)(add, "txtSQLServer").Text = Server
                                                                ' Armed before browse is clicked, so the nested SQL
                                                                ' browser is confirmed with OK and no changes; this
                                                                ' runs in a modal loop nested inside the add
                                                                ' dialog's own loop.
                                                                WhenShown("FrmSqlBrowser", Sub(sql) Find(Of Button)(sql, "cmdOK").PerformClick())
                                                                Find(Of Button)(add, "cmdBrowseSQL").PerformClick()
                                                                ' Read after the browser has closed; with OK and no
                                                                ' edits, the text should come back exactly as given,
                                                                ' which the test checks after cmdNew returns.
                                                                browsed = Find(Of TextBox)(add, "txtSQLServer").Text
                                                                Find(Of Button)(add, "cmdRefresh").PerformClick()
                                                                Dim items = Find(Of ListView)(add, "lvwItems").Items.Cast(Of ListViewItem)
                                                                ' Keeps only this run's logs, in the order listed,
                                                                ' so the expected list is A then B.
                                                                listed = items.Select(Function(i) i.Text).Where(Function(t) t.StartsWith(name)).ToList
                                                                ' Ticking marks the logs to add; B is added even
                                                                ' though it has no root directory.
                                                                items.Where(Function(i) names.Contains(i.Text)).ToList.ForEach(Sub(i) i.Checked = True)
                                                                Find(Of Button)(add, "cmdOK").PerformClick()
                                                            End Sub)
                      End Sub
        Dim catFile = Path.Combine(Path.GetTempPath, name & ".cat")
        ' Starts from a single entry, Old, on another server, so the added logs land after it at
        ' rows 1 and 2.
        Using main = OpenEditor({New Catalogue.CatalogueEntry(7, "Old", "Data Source=elsewhere;Initial Catalog=MyriadLogging")}, catFile)
            Dim list = Find(Of ListView)(main, "lvwItems")
            addLogs({name & " A", name & " B"})
            Find(Of Button)(main, "cmdNew").PerformClick()
            ' The connection dialog hands back the string it was given.
            Assert.Equal(Server, browsed)
            Assert.Equal({name & " A", name & " B"}, listed)
            ' The same log again is refused.
            addLogs({name & " A"})
            ' The refused duplicate shows a message box; it is answered OK and its text is kept
            ' for the check after the editor closes.
            AnswerMessage(DialogResult.OK, messages)
            Find(Of Button)(main, "cmdNew").PerformClick()
            ' Three rows are Old, A and B, so the second A was not added.
            Assert.Equal(3, list.Items.Count)

            ' Row 2 is B. Editing renames it, and Move Up puts it at row 1 with A at row 2;
            ' removing row 0 (Old, after a Yes to the confirmation) leaves B renamed then A.
            SelectRow(list, 2)
            WhenShown("frmEdit", Sub(edit)
                                     Find(Of TextBox)(edit, "txtName").Text = name & " B renamed"
                                     Find(Of Button)(edit, "cmdOK").PerformClick()
                                 End Sub)
            Find(Of Button)(main, "cmdEdit").PerformClick()
            Find(Of Button)(main, "cmdMoveUp").PerformClick()
            SelectRow(list, 0)
            AnswerMessage(DialogResult.Yes, messages)
            Find(Of Button)(main, "cmdRemove").PerformClick()
            ' Saves to catFile, the file the catalogue was opened from.
            Find(Of Button)(main, "cmdSave").PerformClick()
        End Using

        ' Index 0 holds the duplicate refusal; the remove confirmation was added to the list
        ' later.
        Assert.Contains("already in the list", messages(0))
        Dim back As New Catalogue
        ' A fresh Catalogue reads the file, so the checks see what was written to disk and not the
        ' editor's memory.
        Assert.True(back.Read(catFile))
        Assert.Equal({name & " B renamed", name & " A"}, back.Items.Select(Function(i) i.Name))
        ' Entries added through the dialog carry the database as Initial Catalog even though
        ' Server names none.
        Assert.All(back.Items, Sub(i) Assert.Contains("Initial Catalog=MyriadLogging", i.ConnectionStr))
        File.Delete(catFile)
    End Sub

    <Fact>
    Public Sub EditThatWouldDuplicateAnEntryIsRefusedAndLeavesItAsItWas()
        Dim catFile = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString("N") & ".cat")
        ' Same server and port with a different User ID, so the two entries differ only in their
        ' login; both entries have ID 5.
        Dim other = Server.Replace("MyriadLoggingUser", "other") & ";Initial Catalog=MyriadLogging"
        Dim messages As New List(Of String)
        Using main = OpenEditor({New Catalogue.CatalogueEntry(5, "First", Server & ";Initial Catalog=MyriadLogging"), New Catalogue.CatalogueEntry(5, "Second", other)}, catFile)
            Dim list = Find(Of ListView)(main, "lvwItems")
            SelectRow(list, 1)
            WhenShown("frmEdit", Sub(edit)
                                     ' Sets Second's connection to First's without its Initial
                                     ' Catalog; the editor still rejects this as a duplicate of
                                     ' First.
                                     Find(Of TextBox)(edit, "txtSQLConnection").Text = Server
                                     ' Armed before OK, so the refusal's message box is answered
                                     ' inside the edit dialog's loop.
                                     AnswerMessage(DialogResult.OK, messages)
                                     Find(Of Button)(edit, "cmdOK").PerformClick()
                                 End Sub)
            Find(Of Button)(main, "cmdEdit").PerformClick()
            ' Single requires exactly one message, so no other prompt appeared during the edit.
            Assert.Contains("duplicate", messages.Single)
            ' The row's Tag holds the entry; its unchanged login shows that the refused edit left
            ' the entry as it was.
            Assert.Contains("User ID=other", CType(list.Items(1).Tag, Catalogue.CatalogueEntry).ConnectionStr)
        End Using
        File.Delete(catFile)
    End Sub

    <Fact>
    Public Sub OpeningAnotherCatalogueOffersToSaveTheEditsAndCancelKeepsThem()
        ' ChangeExtension swaps the final ".cat", so x.cat gives x.other.cat as the second
        ' catalogue.
        Dim catFile = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString("N") & ".cat"), otherFile = Path.ChangeExtension(catFile, ".other.cat")
        Dim other As New Catalogue
        other.Items.Add(New Catalogue.CatalogueEntry(9, "Other", Server))
        other.Write(otherFile)
        Dim messages As New List(Of String)
        Using main = OpenEditor({New Catalogue.CatalogueEntry(1, "A", Server), New Catalogue.CatalogueEntry(2, "B", Server)}, catFile)
            Dim list = Find(Of ListView)(main, "lvwItems")
            SelectRow(list, 0)
            ' Moving A down gives the order B, A and marks the catalogue edited, so File > Open
            ' will ask whether to save.
            Find(Of Button)(main, "cmdMoveDown").PerformClick()
            ' The file dialog is found by its form type; the path is typed into its editable combo
            ' box, and Open is clicked.
            WhenShown("DialogForm", Sub(dlg)
                                        dlg.Controls.OfType(Of ComboBox).First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = otherFile
                                        dlg.Controls.OfType(Of Button).First(Function(b) b.Text = "Open").PerformClick()
                                    End Sub)
            ' Cancel on the save prompt abandons the open.
            AnswerMessage(DialogResult.Cancel, messages)
            ' Calls the menu handler directly, with the arguments a click would pass.
            main.GetType.GetMethod("mnuFileOpen_Click", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(main, {main, EventArgs.Empty})
            Assert.Contains("has been edited", messages.Single)
            ' SubItems(1) is the name column; the order B, A shows that the edits were kept and
            ' the other file was not loaded.
            Assert.Equal({"B", "A"}, list.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(1).Text))
        End Using
        File.Delete(catFile)
        File.Delete(otherFile)
    End Sub

    <Fact>
    Public Sub SavingACatalogueThatWasOpenedEmptyWatchesItsOwnFile()
        ' Gives x.empty.cat alongside x.cat.
        Dim catFile = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString("N") & ".cat"), emptyFile = Path.ChangeExtension(catFile, ".empty.cat")
        ' A catalogue written with no items.
        Call New Catalogue().Write(emptyFile)
        Dim messages As New List(Of String)
        Using main = OpenEditor({New Catalogue.CatalogueEntry(1, "A", Server)}, catFile)
            ' Opening an empty catalogue reports that it has no items; that message is answered
            ' OK.
            AnswerMessage(DialogResult.OK, messages)
            main.GetType.GetMethod("OpenCatalogueFile", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(main, {emptyFile})
            ' Saves the catalogue that is now open, the empty one.
            main.GetType.GetMethod("mnuFileSave_Click", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(main, {main, EventArgs.Empty})
            ' The catalogue opened first changes; the open one does not.
            File.AppendAllText(catFile, Environment.NewLine)
            ' The No answerer is armed only for this wait, and disposing the timer stops it even
            ' if no message box came.
            Using AnswerMessage(DialogResult.No, messages)
                ' Pumps events for three seconds, so any prompt caused by catFile's change would
                ' be shown and answered in that time.
                Dim until = Date.Now.AddSeconds(3)
                Do While Date.Now < until
                    Application.DoEvents()
                    Threading.Thread.Sleep(50)
                Loop
            End Using
        End Using
        ' Single means only the empty-catalogue message appeared; a prompt about catFile changing
        ' would have added a second one.
        Assert.Contains("does not contain any items", messages.Single)
        File.Delete(catFile)
        File.Delete(emptyFile)
    End Sub

    <Fact>
    Public Sub LogListFromAServerWithoutTheLogTableReportsTheError()
        ' A second SQL stand-in on an empty database.
        Dim port = FreePort(), database = Path.Combine(Path.GetTempPath, Guid.NewGuid.ToString("N") & ".sqlite")
        ' A zero-byte database file, so the second server has no tables.
        File.WriteAllBytes(database, {})
        ' Output is redirected so the loop below can wait for the server to report that it is
        ' ready.
        Dim sql = Process.Start(New ProcessStartInfo("mono", $"""{Path.Combine(Folder, "SqlServerStandIn.exe")}"" /PORT={port} ""/DB={database}""") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim messages As New List(Of String)
        Try
            ' Blocks until that line appears. If the process ends first, ReadLine returns Nothing
            ' and Contains throws, failing the test rather than hanging it.
            Do Until sql.StandardOutput.ReadLine().Contains("stand-in on") : Loop
            ' The add dialog is created on its own, without the main form.
            Using add = CType(Activator.CreateInstance(Editor.GetType("GaldeLio.frmAddCatalogueEntry")), Form)
                add.Show()
                ' Points the dialog at the second server by swapping the port text.
                Find(Of TextBox)(add, "txtSQLServer").Text = Server.Replace(SqlPort, port.ToString)
                AnswerMessage(DialogResult.OK, messages)
                ' Refresh fails because the Log table is missing, and the error is shown in a
                ' message box.
                Find(Of Button)(add, "cmdRefresh").PerformClick()
            End Using
        Finally
            ' Killed in Finally, so the server process and its file are removed even when a step
            ' fails.
            sql.Kill()
            File.Delete(database)
        End Try
        Assert.Contains("reading the Logs", messages.Single)
    End Sub

    ''' <summary>
    ''' The SQL connection dialog shown through DisplayDetails, with the server disabled.
    ''' </summary>
    <Fact>
    Public Sub ConnectionDialogShowsAndHandsBackTheCallersSettings()
        ' The settings are parsed from Server's connection text.
        Dim settings As New SQLConnSettings With {.AdvancedSettingsString = Server}
        ' Starts True, so the False checked later shows that the callback ran and saw the combo
        ' box disabled.
        Dim serverEnabled As Boolean = True
        Using browser = CType(Activator.CreateInstance(Editor.GetType("GaldeLio.FrmSqlBrowser")), Form)
            ' The same instance shows itself through DisplayDetails and is found by name once it
            ' is visible.
            WhenShown("FrmSqlBrowser", Sub(sql)
                                           serverEnabled = Find(Of ComboBox)(sql, "comboServerName").Enabled
                                           Find(Of Button)(sql, "cmdOK").PerformClick()
                                       End Sub)
            ' A late-bound call through CObj; the False argument is what leaves the server name
            ' combo box disabled.
            Assert.True(CObj(browser).DisplayDetails(settings, False))
        End Using
        Assert.False(serverEnabled)
        ' The server name and port are taken from Data Source, and OK hands them back unchanged in
        ' the caller's settings.
        Assert.Equal($"127.0.0.1,{SqlPort}", settings.ServerNameInstance)
    End Sub

End Class
