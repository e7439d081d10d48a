Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Text
Imports GaldeLio.Common5


''' <summary>
''' Encapsulation of a Catalogue INI File
''' </summary>
Public Class Catalogue

       Public Const FileExtension As String = ".cat"

       ''' <summary>
       ''' Declared WithEvents so mItems_CollectionChanged follows whichever collection the field
       ''' holds; assigning a new collection through the constructor or the Items setter moves the
       ''' handler to that collection.
       ''' </summary>
       Private WithEvents mItems As ObservableCollection(Of CatalogueEntry)
	Private mFilename As String = ""
       ''' <summary>
       ''' Set to True by any change to mItems and cleared only by a successful Read or Write, so it
       ''' tracks unsaved changes since the last load or save.
       ''' </summary>
       Private mEdited As Boolean = False

#Region "Move Item"
       ''' <summary>
       ''' The bounds are checked before anything is changed, so a bad index throws and leaves the
       ''' list as it was. NewIndex is the final position, counted after the item has been taken
       ''' out.
       ''' </summary>
       Public Sub MoveItem(ByRef Index As Integer, ByRef NewIndex As Integer)
           If Index >= mItems.Count Then
               Throw New IndexOutOfRangeException("Index")
           End If

           If NewIndex >= mItems.Count Then
               Throw New IndexOutOfRangeException("NewIndex")
           End If

           If Index < 0 Then
               Throw New IndexOutOfRangeException("Index")
           End If

           If NewIndex < 0 Then
               Throw New IndexOutOfRangeException("NewIndex")
           End If

           ' Returning early here means no CollectionChanged is raised, so moving an item onto
           ' itself does not mark the catalogue as edited.
           If Index = NewIndex Then
               Return
           End If

           Dim entry = mItems(Index)
           mItems.RemoveAt(Index)
           ' Example: with A,B,C, MoveItem(0, 2) removes A to leave B,C, then inserts it at 2 to
           ' give B,C,A. The remove and the insert each raise CollectionChanged.
           mItems.Insert(NewIndex, entry)

       End Sub
#End Region

       ''' <summary>
       ''' Filename to be Read/Written
       ''' </summary>
       Public ReadOnly Property Filename As String
		get
			Return mFilename
		End get
	End Property

       ''' <summary>
       ''' <value>true if the items have been edited</value>
       ''' </summary>
       Public Property BeenEdited As Boolean
           Get
               Return mEdited
           End Get
           Set(value As Boolean)
               mEdited = value
           End Set
       End Property

       ''' <summary>Collection of CatalogueItems</summary>
       Public Property Items() As ObservableCollection(Of CatalogueEntry)
		Get
			Return mItems
		End Get
           Set(value As ObservableCollection(Of CatalogueEntry))
               ' Assigning a collection does not raise CollectionChanged, so replacing Items
               ' leaves BeenEdited unchanged.
               mItems = value
           End Set
	End Property

	''' <summary>
	''' Construction
	''' </summary>
	Sub New()
		' A newly created collection raises no change events, so a new catalogue starts with
		' BeenEdited False.
		mItems = new ObservableCollection(Of CatalogueEntry)
		mFilename = ""
	End Sub

        
       Sub New(ByRef Filename As String)
           ' Runs the parameterless constructor first so mItems exists. No file is read here; the
           ' stored name is what a later Write() with no argument uses.
           Me.New
           mFilename = Filename
       End Sub

       'Connects to each CatalogueEntry to compile a list of those that are no longer valid,
       'removes them and returns the report of what was removed and what is left ("" when all are valid)
       Public Function Filter() As String

           'List of invalid CatalogueEntries
           Dim lInvalidCatalogueEntries As Lazy(Of List(Of CatalogueEntry)) = New Lazy(Of List(Of CatalogueEntry))()

           'The basic data access query
           Dim sql As String = "SELECT ID FROM [Log] WHERE ID = @ID"

           ' Each entry is checked on its own connection, which the Using block closes. A
           ' malformed connection string or a failing query throws into the Catch, and the entry
           ' is then counted as invalid.
           For Each catalogueEntry As CatalogueEntry In mItems
               Try
                   Using dbConn As New SqlClient.SqlConnection(catalogueEntry.ConnectionStr)
                       'Open quickly
                       If QuickOpen(dbConn, 3000, "") Then
                           Using cmd As New SqlClient.SqlCommand(sql, dbConn)
                               cmd.Parameters.AddWithValue("@ID", catalogueEntry.ID)
                               ' When no row matches, ExecuteScalar gives Nothing, & "" turns it
                               ' into "", and Val("") is 0. Example: for ID 7 with no row, 0 <> 7,
                               ' so the entry is invalid.
                               If Val(cmd.ExecuteScalar & "") <> catalogueEntry.ID Then
                                   'Log is not in this DB
                                   lInvalidCatalogueEntries.Value.Add(catalogueEntry)
                               End If
                           End Using
                       Else
                           'Could not connect quickly
                           lInvalidCatalogueEntries.Value.Add(catalogueEntry)
                       End If
                   End Using
               Catch ex As Exception
                   'Add the entry to the invalid list
                   lInvalidCatalogueEntries.Value.Add(catalogueEntry)
               End Try
           Next

           ' IsValueCreated is True only once .Value has been read, which happens only when an
           ' entry is added to the invalid list. With no failures the Lazy list is never created
           ' and the function returns "".
           If lInvalidCatalogueEntries.IsValueCreated Then
               'One or more invalid catalogue entry was found

               Dim sb As String = "Connections to the following logs could not be made:" & StrDup(2, Environment.NewLine)

               'Remove the invalid entries from the collection
               For Each invalidCatalueEntry As CatalogueEntry In lInvalidCatalogueEntries.Value
                   Try
                       ' The builder throws on a string it cannot parse, and the Catch then writes
                       ' the name without a data source.
                       Dim sqlConnStrBuilder = New SqlClient.SqlConnectionStringBuilder(invalidCatalueEntry.ConnectionStr)
                       sb &= invalidCatalueEntry.Name & " (" & sqlConnStrBuilder.DataSource & ")" & Environment.NewLine
                   Catch _
                       ex As Exception
                       sb &= invalidCatalueEntry.Name & Environment.NewLine
                   End Try
                   ' Entries are removed while looping over the separate invalid list, not over
                   ' mItems, which would throw if changed during its own For Each. Each removal
                   ' sets BeenEdited.
                   mItems.Remove(invalidCatalueEntry)
               Next

               ' If every entry was invalid, the report ends here with no list of available logs.
               If mItems.Count = 0 Then
                   sb &= Environment.NewLine & "No Logs in the Catalogue file '" & mFilename & " could be opened."
                   Return sb
               End If


               sb &= Environment.NewLine & "The following Logs are available:" + StrDup(2, Environment.NewLine)

               'Make a copy so we can keep the original order.
               Dim l As List(Of CatalogueEntry) = mItems.ToList()
               'Sort the copy
               l.Sort(Function(a As CatalogueEntry, b As CatalogueEntry) String.Compare(a.Name, b.Name))

               ' The available logs are listed from the sorted copy in name order, while mItems
               ' keeps its original order.
               For Each validatedEntry As CatalogueEntry In l
                   sb &= validatedEntry.Name & Environment.NewLine
               Next
               Return sb
           End If
           Return ""
       End Function


       ''' <summary>
       ''' Reads the selected INI File
       ''' </summary>
       ''' <param name="sFilename">fully qualified name of file to be read</param>
	''' <remarks>
	''' Stops reading at the last 'complete' record
	''' i.e. no partial data is recovered
	''' </remarks>
	Public Function Read(byref sFilename As string) As Boolean
		___BRDebug.EnterMethod()

		'Check the file exists
		If Not CheckFileExists(sFilename) Then
			' When the file is missing, the current items and filename are left untouched.
			Dim sb = "File " & sFilename & " not found"
			___BRDebug.ExitMethod(sb)
			Return False
		End If

		Try

			Dim ini As New cINIFile(sFilename)
			Dim iID As Integer = 0
			Dim sName As String = ""
			Dim sConnection As String = ""

			Dim sb = "Reading entries..."
			___BRDebug.Append(sb)

			'Read data into memory
			mItems.Clear()

			' Sections are named by the loop counter in D2 format, so 1 gives "01" and 100 gives
			' "100". Each section's first three lines are taken by position as ID, Name and
			' Connection.
			For iLoop = 1 To 1000

				Dim sa = ini.ReadSectionAsStringArray(iLoop.ToString("D2"))
				' The value is the text after the first "=". Val reads its leading number, so
				' "ID=12" gives 12. A section whose ID is zero or less is skipped.
				iID = Val(sa(0).Substring(sa(0).IndexOf("=") + 1))
				If iID > 0 Then
					sName = sa(1).Substring(sa(1).IndexOf("=") + 1)
					sConnection = sa(2).Substring(sa(2).IndexOf("=") + 1)
					'Push the data into memory
                       If Not String.IsNullOrWhiteSpace(sName) AndAlso Not String.IsNullOrWhiteSpace(sConnection) Then
                           ' A section with a blank name or connection is skipped without any
                           ' error.
                           Dim catalogueEntry As New CatalogueEntry(iID, sName, sConnection)
                           catalogueEntry.ClientOverridePath = ini.ReadString(iLoop.ToString("D2"), "ClientPathOverride", "")
                           ' The override is in use only when a non-blank path was read. Write
                           ' saves the path only when this flag is set, so a loaded catalogue
                           ' saves it again.
                           catalogueEntry.UseClientOverridePath = Not String.IsNullOrWhiteSpace(catalogueEntry.ClientOverridePath)
                           Me.Items.Add(catalogueEntry)
                           sb = "Read " & catalogueEntry.ToString
                           ___BRDebug.Append(sb)
                       End If
                   End If
               Next

			' These are set only after every section has been read. A failure partway through
			' skips them, and the Catch then runs, keeping whatever entries were already added.
			mFilename = sFilename
			Read = True
			BeenEdited = false
		Catch _
				ex As Exception
			Dim s = "Error reading catalogue: " & ex.Message
			___BRDebug.Append(s)
			Read = False
			' Clearing the name means a later Write() with no argument returns False.
			mFilename = ""
		End Try
		___BRDebug.ExitMethod
	End Function

	''' <summary>
	''' Write the Catalogue to file
	''' </summary>
	''' <param name="sFilename">if set, changes the INI files filename to be</param>
	Public Function Write(Optional ByRef sFilename As String = "") As Boolean
		___BRDebug.EnterMethod

		'user has supplied a filename - override anything already set
		If Not String.IsNullOrWhiteSpace(sFilename) Then mFilename = sFilename

		'no filename available
		If String.IsNullOrWhiteSpace(mFilename) Then
			Dim s = "No Filename Specified"
			___BRDebug.ExitMethod(s)
			Return False
		End If

		' The section counter starts at 1, so the first section is "01", matching the names Read
		' looks for.
		Dim iLoop As Integer = 1
		Dim sb As New StringBuilder("")

		Try
			Dim s = "Writing items..."
			___BRDebug.Append(s)
			' Each entry becomes a block such as "[01]", "ID=5", "Name=Main", "Connection=...", an
			' optional ClientPathOverride line, then a blank line.
			For Each pair In mItems									' Convert to INI file format:

				s = "Writing item: " + pair.ToString()
				___BRDebug.Append(s)
				With sb
					.Append("[").Append(iLoop.ToString("D2")).Append("]").Append(Environment.NewLine)
					.Append("ID=").Append(pair.ID).Append(Environment.NewLine)
					.Append("Name=").Append(pair.Name).Append(Environment.NewLine)
					Try
						' A string that parses is written in the builder's rebuilt form; one that
						' does not parse is written unchanged.
						Dim sqlConnStrBuilder As New System.Data.SqlClient.SqlConnectionStringBuilder(pair.ConnectionStr)
						.Append("Connection=").Append(sqlConnStrBuilder.ConnectionString).Append(Environment.NewLine)
					Catch _
							ex As Exception
						.Append("Connection=").Append(pair.ConnectionStr).Append(Environment.NewLine)
                       End Try

                       if pair.UseClientOverridePath Then
                           .Append(string.Format("{0}=", "ClientPathOverride")).Append(pair.ClientOverridePath).Append(Environment.NewLine)
                       End If

                       .Append(Environment.NewLine)
				End With
				iLoop += 1
                   ' Stops after the 1000th entry, which is also the highest section number Read
                   ' looks for.
                   If iLoop > 1000 Then
                       Exit For
                   End If
               Next

               Try
                   ' WriteAllText replaces the whole file. The rethrow goes to the outer Catch,
                   ' which returns False and leaves BeenEdited as it was.
                   File.WriteAllText(mFilename, sb.ToString)
                   Write = True
               Catch _
                       ex As Exception
                   Throw
               End Try
			' iLoop is one past the last section written, so three items give "Written 3 items".
			s = "Written " & CStr(iLoop - 1) & " items"
			___BRDebug.Append(s)
			BeenEdited = false
			
		Catch ex As Exception
			Dim s = "Error writing catalogue: " & ex.Message
			___BRDebug.Append(s)
			Write = False
		End Try
	End Function


       ''' <summary>
       ''' Event raised when the catalogue file has been changed
       ''' </summary>
       Public Class CatalogueFileChangedEventArgs
           Inherits EventArgs

           Public Property Handled As Boolean
           Public Property Catalogue As Catalogue

       End Class

       Private Sub mItems_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs) Handles mItems.CollectionChanged
           ' Any add, remove, move, replace or clear marks the catalogue as edited, including the
           ' Clear inside Read.
           mEdited = True
       End Sub

       ''' <summary>
       ''' Returns "" when the connection or query fails or no row has that ID. The &amp; "" also
       ''' turns a null column into "".
       ''' </summary>
       Public Shared Function GetLogRootDirectory(connStr As String, logId As Integer) As String
           Dim rootDirectory As String = ""

           Try
               Using conn As New SqlClient.SqlConnection(connStr)
                   conn.Open()

                   Using cmd As New SqlClient.SqlCommand("SELECT [RootDirectory] FROM [Log] WHERE ID = @ID", conn)
                       cmd.Parameters.AddWithValue("@ID", logId)
                       Using reader = ExecuteReaderRetry(cmd, 5, 250)
                           If reader.Read Then
                               rootDirectory = reader("RootDirectory") & ""
                           End If
                       End Using
                   End Using
               End Using
           Catch _
               ex As Exception
           End Try

           Return rootDirectory
       End Function


	''' <summary>
	''' A single catalogue item
	''' </summary>
       Public Class CatalogueEntry
           Public Property ID() As Integer
           Public Property Name() As String
           Public Property ConnectionStr() As String

           Public Sub New()
               ' Read never creates an entry with ID 0, because it skips sections whose ID is zero
               ' or less.
               Me.New(0, "", "")
           End Sub

           Public Sub New (byref iID as Integer, byref sName as string, byref sConnectionStr As String)
               Me.ID = iID
               Me.Name = sName
               Me.ConnectionStr = sConnectionStr
           End Sub

           Public Property ClientOverridePath() As String = ""
           Public Property UseClientOverridePath AS Boolean

           Public ReadOnly Property ConnectionStrShort As String
               Get
                   ___BRDebug.EnterMethod()
                   Dim result As String
                   Try
                       Dim sqlConnStrBuilder = New SqlClient.SqlConnectionStringBuilder(ConnectionStr)
                       ' Example: "Data Source=SRV1;Integrated Security=True" gives "SRV1 {Windows
                       ' Auth}". A string that cannot be parsed gives "".
                       result = sqlConnStrBuilder.DataSource & " {" & IIf(sqlConnStrBuilder.IntegratedSecurity, "Windows Auth", "SQL Server Auth") & "}"
                   Catch _
                           ex As Exception
                       result = ""
                   End Try
                   ___BRDebug.ExitMethod()
                   Return result
               End Get
           End Property

           Overrides Function ToString() As String
               ___BRDebug.EnterMethod()
               ' {0} is the newline, so ID, Name and ConnectionStr fill {1} to {3}. Read and Write
               ' put this text into their debug log lines.
               Dim s = String.Format("ID: {1}{0}Name: {2}{0}Connection: {3}{0}", Environment.NewLine, ID, Name, ConnectionStr)
               ___BRDebug.ExitMethod()
               Return s
           End Function
	End Class

End Class
