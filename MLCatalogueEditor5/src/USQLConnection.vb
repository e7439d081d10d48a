' Provides a user control that edits a SQLConnSettings object in one of two modes: standard mode
' uses separate server, authentication, login and extra-parameter fields, and advanced mode uses
' one raw connection string. Assigning ConnectionSettings copies the object into the controls, and
' UpdateConnectionSettings copies the controls back. CheckSettingsValid separately rejects empty
' or unparsable input. The mbSQLEnabled flag and the mode buttons drive
' optStandardMode_CheckedChanged, which recalculates which inputs are enabled and cascades into
' the authentication and additional-parameter handlers. The browse button checks that the SQL
' Server Browser service is running, then lists local instances found by a background enumeration.
Imports System.Data.Sql
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.ServiceProcess
Imports System.Threading
Imports GaldeLio.MLCore5

Public Class USQLConnection

    ''' <summary>
    ''' Fixed height in pixels that the Resize handler enforces on the control.
    ''' </summary>
    Private Const CONTROL_HEIGHT As Integer = 270
    ''' <summary>
    ''' Holds SqlDataSourceEnumerator.Instance during a search; the background thread in
    ''' EnumerateSQLServers reads it.
    ''' </summary>
    Private mEnumerator As SqlDataSourceEnumerator

    Private mclsConnectionSettings As SQLConnSettings
    Private mbDisplayEnabledFrame As Boolean
    Private mbDisplaySQLEnabled As Boolean
    ''' <summary>
    ''' Master switch: when False, optStandardMode_CheckedChanged disables every input it manages,
    ''' whatever mode is chosen.
    ''' </summary>
    Private mbSQLEnabled As Boolean
    ''' <summary>
    ''' Raised on every assignment to SQLEnabled, even when the value is unchanged.
    ''' </summary>
    Public Event SQLEnabledChange(SQLEnabled As Boolean)

    ''' <summary>
    ''' Property to set/get the primary object that this class manages
    ''' </summary>
    ''' <remarks></remarks>
    <Browsable(False)> Public Property ConnectionSettings() As SQLConnSettings
        Get
            Return mclsConnectionSettings
        End Get
        Set(ByVal value As SQLConnSettings)
            ' Assigning Nothing only clears the field; the controls keep their current values.
            mclsConnectionSettings = value

            If Not mclsConnectionSettings Is Nothing Then

                With mclsConnectionSettings

                    ' Set first so the mode buttons are enabled or disabled before the values
                    ' below are loaded.
                    SQLEnabled = .SQLEnabled

                    comboServerName.Text = .ServerNameInstance
                    ' Index 0 and 1 match the order of the two entries added to the combo's data
                    ' source in New.
                    comboAuthentication.SelectedIndex = If(.AuthenticationMode = SQLConnSettings.SQLAuthMode.WindowsAuthentication, 0, 1)

                    txtLoginName.Text = .LoginName
                    txtPassword.Text = .Password

                    If .SettingsMode = SQLConnSettings.SQLSettingsMode.Standard Then
                        optStandardMode.Checked = True
                    Else
                        optAdvancedMode.Checked = True
                    End If

                    ' A blank or whitespace-only value leaves the extra-parameters box unchecked
                    ' and empty.
                    If .AdditionalParameters Is Nothing OrElse .AdditionalParameters.Trim.Length = 0 Then
                        chkAdditional.Checked = False
                        txtAdditional.Text = ""
                    Else
                        chkAdditional.Checked = True
                        txtAdditional.Text = .AdditionalParameters
                    End If

                    txtAdvancedConfig.Text = .AdvancedSettingsString

                    ' Called directly because setting Checked to the value it already has raises
                    ' no CheckedChanged, so the enable states would otherwise not be recalculated.
                    optStandardMode_CheckedChanged(Me, System.EventArgs.Empty)

                End With

            End If

        End Set
    End Property

    ''' <summary>
    ''' Returns True only when the fields for the active mode are filled and the relevant text
    ''' parses as a connection string. Standard mode needs a server name, a selected authentication
    ''' entry and, for SQL Server authentication, a login name; advanced mode needs a non-blank
    ''' string.
    ''' </summary>
    Public Function CheckSettingsValid() As Boolean

        CheckSettingsValid = False

        If optStandardMode.Checked Then
            If comboServerName.Text.Trim.Length = 0 OrElse comboAuthentication.SelectedIndex < 0 _
                    OrElse (comboAuthentication.SelectedValue = SQLConnSettings.SQLAuthMode.SQLAuthentication AndAlso txtLoginName.Text.Trim.Length = 0) Then
                Exit Function
            End If
        Else
            If txtAdvancedConfig.Text.Trim.Length = 0 Then
                Exit Function
            End If
        End If

        ' SqlConnectionStringBuilder throws on malformed input; the builder is discarded because
        ' only the parse matters. In standard mode the additional-parameters text is what gets
        ' parsed, and an empty string parses successfully.
        Try
            If optStandardMode.Checked Then
                Dim SQL As New SqlConnectionStringBuilder(txtAdditional.Text)
            Else
                Dim SQL As New SqlConnectionStringBuilder(txtAdvancedConfig.Text)
            End If
            CheckSettingsValid = True
        Catch ex As Exception
            ' On a parse failure the result stays False.
            ReportError("parsing the Additional Parameters", ex, False)
        End Try

    End Function

    ''' <summary>
    ''' Writes the control values back into the held settings object; returns False only when no
    ''' object is assigned, and does no validation itself.
    ''' </summary>
    Public Function UpdateConnectionSettings() As Boolean

        If mclsConnectionSettings Is Nothing Then Return False

        With mclsConnectionSettings

            .ServerNameInstance = comboServerName.Text
            ' SelectedValue is the Integer Item2 of the chosen tuple, so it maps straight onto the
            ' authentication mode.
            .AuthenticationMode = CInt(comboAuthentication.SelectedValue)

            .LoginName = txtLoginName.Text
            .Password = txtPassword.Text

            ' Unchecked means no extra parameters, even if the box still holds text.
            If chkAdditional.Checked Then
                .AdditionalParameters = txtAdditional.Text
            Else
                .AdditionalParameters = ""
            End If

            If optStandardMode.Checked Then
                .SettingsMode = SQLConnSettings.SQLSettingsMode.Standard
                ' Rebuilds the advanced string from the standard fields and shows it, so advanced
                ' mode starts from the equivalent connection string.
                .UpdateAdvancedString()
                txtAdvancedConfig.Text = .AdvancedSettingsString
            Else
                .SettingsMode = SQLConnSettings.SQLSettingsMode.Advanced
                .AdvancedSettingsString = txtAdvancedConfig.Text
            End If

        End With

        Return True

    End Function

    ''' <summary>
    ''' Marks Space, and keys whose codes equal those of the quote, ampersand, apostrophe, comma,
    ''' colon, semicolon and at-sign characters, as handled.
    ''' </summary>
    Private Sub comboServerName_KeyUp(sender As Object, e As KeyEventArgs) Handles comboServerName.KeyUp
        Select Case e.KeyCode
            Case Keys.Space
                e.Handled = True
            Case Asc(""""), Asc("&"), Asc("'"), Asc(","), Asc(":"), Asc(";"), Asc("@")
                e.Handled = True
        End Select
    End Sub

    ''' <summary>
    ''' On entry, focus goes to the first input of whichever mode is selected.
    ''' </summary>
    Private Sub USQLConnection_Enter(sender As Object, e As System.EventArgs) Handles Me.Enter

        If optStandardMode.Checked Then
            comboServerName.Focus()
        ElseIf optAdvancedMode.Checked Then
            txtAdvancedConfig.Focus()
        End If

    End Sub

    ''' <summary>
    ''' Forces the height back to CONTROL_HEIGHT (270) after any resize. Setting Height raises
    ''' Resize again, but the second pass finds the height equal and stops. Width is left free.
    ''' </summary>
    Private Sub USQLConnection_Resize(sender As Object, e As System.EventArgs) Handles Me.Resize

        Dim lngRequiredHeight As Integer

        lngRequiredHeight = CONTROL_HEIGHT
        If mbDisplayEnabledFrame Then lngRequiredHeight = CONTROL_HEIGHT
        If Me.Height <> lngRequiredHeight Then Me.Height = lngRequiredHeight

    End Sub

    ''' <summary>
    ''' Applies the colour to the control and to top-level labels, radio buttons and check boxes.
    ''' Controls nested inside containers are not reached, and lblSearchingSQL keeps its own colour.
    ''' </summary>
    Public Property BackColour() As System.Drawing.Color
        Get
            Return Me.BackColor
        End Get
        Set(ByVal value As System.Drawing.Color)
            Me.BackColor = value

            For Each ctrMain As Control In Me.Controls

                If (TypeOf (ctrMain) Is Label _
                        Or TypeOf (ctrMain) Is RadioButton _
                        Or TypeOf (ctrMain) Is CheckBox) AndAlso ctrMain IsNot lblSearchingSQL Then
                    ctrMain.BackColor = value

                End If

            Next

        End Set
    End Property

    ''' <summary>
    ''' Setting this stores the flag, enables the two mode buttons to match, reapplies every other
    ''' enable state, then raises SQLEnabledChange.
    ''' </summary>
    Public Property SQLEnabled() As Boolean
        Get
            Return mbSQLEnabled
        End Get
        Set(ByVal value As Boolean)
            mbSQLEnabled = value
            optStandardMode.Enabled = value
            optAdvancedMode.Enabled = value
            optStandardMode_CheckedChanged(Me, System.EventArgs.Empty)

            RaiseEvent SQLEnabledChange(value)

        End Set
    End Property

    Public Property DisplayEnabledFrame() As Boolean
        Get
            Return mbDisplayEnabledFrame
        End Get
        Set(ByVal value As Boolean)
            mbDisplayEnabledFrame = value
        End Set
    End Property

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Each tuple pairs display text (Item1) with the authentication-mode value (Item2); the
        ' binding below uses these as DisplayMember and ValueMember.
        Dim AuthModes As Generic.List(Of Tuple(Of String, Integer)) = New Generic.List(Of Tuple(Of String, Integer))

        ' Add any initialization after the InitializeComponent() call.
        AuthModes.Add(New Tuple(Of String, Integer)("Windows Authentication", SQLConnSettings.SQLAuthMode.WindowsAuthentication))
        AuthModes.Add(New Tuple(Of String, Integer)("SQL Server Authentication", SQLConnSettings.SQLAuthMode.SQLAuthentication))
        comboAuthentication.DataSource = AuthModes
        comboAuthentication.DisplayMember = "Item1"
        comboAuthentication.ValueMember = "Item2"
        comboAuthentication.SelectedValue = SQLConnSettings.SQLAuthMode.WindowsAuthentication

        DisplayEnabledFrame = True
        mbDisplaySQLEnabled = True
        ' The combo is bound before ConnectionSettings is assigned, because that setter selects an
        ' index in it.
        If Not DesignMode Then ConnectionSettings = New SQLConnSettings()
        ' Runs after ConnectionSettings, so the control starts enabled whatever SQLEnabled value
        ' the new settings object held.
        SQLEnabled = True

    End Sub

    ''' <summary>
    ''' Reuses the standard handler, since a change to either button needs the same recalculation,
    ''' then moves focus to the raw-string box.
    ''' </summary>
    Private Sub optAdvancedMode_CheckedChanged(sender As Object, e As System.EventArgs) Handles optAdvancedMode.CheckedChanged
        optStandardMode_CheckedChanged(sender, e)
        If txtAdvancedConfig.Enabled Then txtAdvancedConfig.Focus()
    End Sub

    ''' <summary>
    ''' Login and password are enabled only when SQL is enabled, standard mode is on and SQL Server
    ''' authentication is selected; with no selection (index -1) they stay disabled.
    ''' </summary>
    Private Sub comboAuthentication_SelectedIndexChanged(sender As Object, e As System.EventArgs) Handles comboAuthentication.SelectedIndexChanged

        Dim bSqlLoginEnabled As Boolean

        With comboAuthentication
            If .SelectedIndex >= 0 Then
                bSqlLoginEnabled = mbSQLEnabled AndAlso optStandardMode.Checked AndAlso .SelectedValue = SQLConnSettings.SQLAuthMode.SQLAuthentication
            End If
        End With

        lblLoginNameDesc.Enabled = bSqlLoginEnabled
        txtLoginName.Enabled = bSqlLoginEnabled
        lblPasswordDesc.Enabled = bSqlLoginEnabled
        txtPassword.Enabled = bSqlLoginEnabled
        If txtLoginName.Enabled Then txtLoginName.Focus()

    End Sub

    ''' <summary>
    ''' The extra-parameters box is editable only in standard mode with the check box ticked.
    ''' </summary>
    Private Sub chkAdditional_CheckedChanged(sender As Object, e As System.EventArgs) Handles chkAdditional.CheckedChanged
        txtAdditional.Enabled = chkAdditional.Checked AndAlso optStandardMode.Checked
        If chkAdditional.Checked Then txtAdditional.Focus()
    End Sub

    ''' <summary>
    ''' Central enable routine, also called directly from the setters and the advanced handler.
    ''' Example: with SQL enabled and advanced mode chosen, only txtAdvancedConfig is enabled among
    ''' the inputs set here.
    ''' </summary>
    Private Sub optStandardMode_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optStandardMode.CheckedChanged

        Dim bAdvanced As Boolean

        bAdvanced = optAdvancedMode.Checked
        txtAdvancedConfig.Enabled = If(Not mbSQLEnabled, False, bAdvanced)

        lblServerNameDesc.Enabled = (mbSQLEnabled And (Not bAdvanced))
        comboServerName.Enabled = (mbSQLEnabled AndAlso (Not bAdvanced))
        lblAuthenticationDesc.Enabled = (mbSQLEnabled And (Not bAdvanced))
        comboAuthentication.Enabled = (mbSQLEnabled AndAlso (Not bAdvanced))
        cmdBrowseSQLServers.Enabled = (mbSQLEnabled AndAlso (Not bAdvanced))
        ' Re-evaluated here because the login fields depend on the mode and on mbSQLEnabled, not
        ' just on the combo selection.
        comboAuthentication_SelectedIndexChanged(Me, System.EventArgs.Empty)
        chkAdditional.Enabled = (mbSQLEnabled And (Not bAdvanced))
        chkAdditional_CheckedChanged(Me, System.EventArgs.Empty)

        If optStandardMode.Checked Then comboServerName.Focus()

    End Sub

    ''' <summary>
    ''' The service status is queried under two names: "SQL Server Browser" first, and "SQLBrowser"
    ''' only if the first is not running. Each lookup failure is logged and counts as not running.
    ''' </summary>
    Private Sub cmdBrowseSQLServers_Click(sender As System.Object, e As System.EventArgs) Handles cmdBrowseSQLServers.Click

        Call EnterMethod()
        Dim bBrowserRunning As Boolean = False
        Using cSQLBrowserService As New ServiceController

            Try
                Call Append("Checking SQL Server Browser state", DebugMode.Normal, DebugIndent.None)
                cSQLBrowserService.ServiceName = "SQL Server Browser"
                cSQLBrowserService.Refresh()
                If cSQLBrowserService.Status = ServiceControllerStatus.Running Then bBrowserRunning = True
                Call Append("SQL Server Browser state is " & cSQLBrowserService.Status.ToString, DebugMode.Normal, DebugIndent.None)
            Catch ex As Exception
                Call Append("Error checking SQL Server Browser state: " & ex.Message, DebugMode.Normal, DebugIndent.None)
            End Try

            If Not bBrowserRunning Then
                Try
                    Call Append("Checking SQLBrowser state", DebugMode.Normal, DebugIndent.None)
                    cSQLBrowserService.ServiceName = "SQLBrowser"
                    cSQLBrowserService.Refresh()
                    If cSQLBrowserService.Status = ServiceControllerStatus.Running Then bBrowserRunning = True
                    Call Append("SQL Server Browser state is " & cSQLBrowserService.Status.ToString, DebugMode.Normal, DebugIndent.None)
                Catch ex As Exception
                    Call Append("Error checking SQL Server Browser state: " & ex.Message, DebugMode.Normal, DebugIndent.None)
                End Try
            End If

        End Using

        If Not bBrowserRunning Then
            MsgBox("The SQL Server Browser service is not running on this computer so you cannot search for SQL Server instances.  The SQL Server Browser service can be " & _
                   "started in Control Panel :: Administrative Tools :: Services.", MsgBoxStyle.Information, My.Application.Info.Title)
            Exit Sub
        End If


        ' Asks only for instances on this computer (LocalOnly True) and replaces the combo's item
        ' list with the result.
        Dim lcolList As Collections.Generic.List(Of String)
        lcolList = EnumerateSQLServers(True)

        comboServerName.Items.Clear()
        For Each lsItem As String In lcolList
            comboServerName.Items.Add(lsItem)
        Next

        ' A non-zero count converts to True.
        If comboServerName.Items.Count Then
            comboServerName.DroppedDown = True
        Else
            MsgBox("No SQL Server instances were found on this computer.  This could be because SQL Server is not installed, or the SQL Server Browser service is not " & _
                   "running.", MsgBoxStyle.Information, My.Application.Info.Title)
        End If

    End Sub

    ''' <summary>
    ''' Runs the network search on a background thread while the UI thread keeps pumping messages,
    ''' then builds "server\instance" strings. LocalOnly True keeps rows whose ServerName equals
    ''' My.Computer.Name, ignoring case; False keeps all rows. Duplicates are not removed.
    ''' </summary>
    Public Function EnumerateSQLServers(ByRef LocalOnly As Boolean) As List(Of String)

        Dim bOK As Boolean
        Dim dtDataSources As DataTable = Nothing
        Dim ServerList As New Generic.List(Of String)
        Dim SQLEnumEvent As New Threading.ManualResetEvent(False)

        ' The wait cursor and the label are shown, and the label refreshed, before the search so
        ' the user sees them while it runs.
        Cursor = Cursors.WaitCursor
        lblSearchingSQL.Visible = True
        lblSearchingSQL.Refresh()

        mEnumerator = SqlDataSourceEnumerator.Instance

        ' GetDataSources blocks until the search completes, so it runs on a separate
        ' lowest-priority thread. Both the success and failure paths assign a table, empty on
        ' failure, before signalling.
        Dim ThreadExec = New Threading.Thread(
                Sub()
                    Try
                        dtDataSources = mEnumerator.GetDataSources()
                    Catch ex As Exception
                        ' A search that fails (network, rights, or no server browsing as under Mono)
                        ' finds no servers, and the wait below ends.
                        Call Append("Error enumerating SQL Server instances: " & ex.Message, DebugMode.Normal, DebugIndent.None)
                        dtDataSources = New DataTable
                    End Try
                    SQLEnumEvent.Set()
                End Sub
        ) With {
            .Priority = ThreadPriority.Lowest
        }
        ThreadExec.Start()

        ' The loop tests the table variable, not the event. Each pass waits up to 250 ms, then
        ' DoEvents lets the form repaint and respond.
        While dtDataSources Is Nothing

            Call SQLEnumEvent.WaitOne(250)
            System.Windows.Forms.Application.DoEvents()

        End While

        For Each rowDataSource As DataRow In dtDataSources.Rows

            Dim sNewServer As String = ""

            ' Example: ServerName "PC1" and InstanceName "SQLEXPRESS" give "PC1\SQLEXPRESS". A
            ' blank InstanceName gives "PC1", and a blank ServerName leaves just the instance
            ' name.
            If Not IsDBNull(rowDataSource("ServerName")) AndAlso Not String.IsNullOrWhiteSpace(rowDataSource("ServerName")) Then
                sNewServer = rowDataSource("ServerName")
            End If

            If Not IsDBNull(rowDataSource("InstanceName")) AndAlso Not String.IsNullOrWhiteSpace(rowDataSource("InstanceName")) Then
                If Not String.IsNullOrWhiteSpace(sNewServer) Then sNewServer &= "\"
                sNewServer &= rowDataSource("InstanceName")
            End If

            Call Append("Found SQL instance " & sNewServer, DebugMode.Normal, DebugIndent.None)

            bOK = False
            ' With LocalOnly True, a row with ServerName "pc1" on computer "PC1" is kept; a row
            ' from another machine, or one with a blank ServerName, is dropped.
            If Not IsDBNull(rowDataSource("ServerName")) AndAlso Not String.IsNullOrWhiteSpace(rowDataSource("ServerName")) AndAlso rowDataSource("ServerName").ToString.ToUpper = My.Computer.Name.ToUpper Then
                bOK = True
            ElseIf Not LocalOnly Then
                bOK = True
            End If

            If bOK Then
                ServerList.Add(sNewServer)
            End If

        Next

        ' Opens the drop-down even when no servers were found.
        comboServerName.DroppedDown = True
        lblSearchingSQL.Visible = False

        ' The table is disposed after its strings are copied; the returned list does not depend on
        ' it.
        If dtDataSources IsNot Nothing Then dtDataSources.Dispose()
        SQLEnumEvent.Dispose()

        Me.Cursor = Cursors.Default

        EnumerateSQLServers = ServerList

    End Function

End Class
