Option Strict On
Option Explicit On

Imports GaldeLio.HardwareServiceCore5

Public Class frmHardwareServer

    Private Const HardwareServerTimeoutMs As Integer = 10000 ' 10 seconds

    Private _IsNew As Boolean = True

    Private mServerInfo As ServerInfo

    Private mbEdited As Boolean
    Private mbConnectionTestSucceeded As Boolean

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Property IsNew() As Boolean
        Get
            Return _IsNew
        End Get
        Set(ByVal value As Boolean)
            _IsNew = value
        End Set
    End Property

    '*************************************************************************
    '* Name:  ServerInfo
    '* Parameters:
    '*  ServerInfo:
    '*      The ServerInfo object to specify the name and the address and
    '*      get the name and address the user specified.
    '* Remarks:
    '*      The name is the name chosen by the user for the connection.
    '*************************************************************************
    Public Property ServerInfo() As ServerInfo
        Get
            Return mServerInfo
        End Get
        Set(ByVal value As ServerInfo)
            ___BRDebug.EnterMethod()
            If value IsNot Nothing Then
                ___BRDebug.Append("Value is " & value.Description & "," & value.Address & "," & value.Reference, DebugMode.Normal, DebugIndent.None)
                If mServerInfo Is Nothing Then
                    ' Only the first assigned value is copied into the form's own object. Later
                    ' assignments update the boxes but keep that object, so callers must read
                    ' ServerInfo back after the dialog closes.
                    mServerInfo = New ServerInfo(value.Reference, value.Address, value.Description, ServerInfo.DefaultPort)
                End If

                ' These assignments raise TextChanged when they change the text, so loaded values
                ' count as edited and force a test on OK.
                txtDescription.Text = value.Description
                txtAddress.Text = value.Address
            End If
            ___BRDebug.ExitMethod()
        End Set
    End Property

    '*************************************************************************
    '* EnableOKButton:
    '* Parameters: None
    '* Remarks: Enable the "OK" button if the specified information is valid.
    '*************************************************************************
    Private Sub EnableOKButton()
        Dim bEnableOK As Boolean

        bEnableOK = True

        ' Whitespace-only entries count as empty and keep OK disabled.
        If txtDescription.Text.Trim.Length = 0 Then
            bEnableOK = False
        End If

        If txtAddress.Text.Trim.Length = 0 Then
            bEnableOK = False
        End If

        cmdOK.Enabled = bEnableOK

    End Sub

    '*************************************************************************
    '* Name: txtDescription_TextChanged
    '* Parameters:
    '*  sender:
    '*  See .NET documentation for more details on sender.
    '*  e: See .NET documentation for more details on System.EventArgs.
    '* Remarks:
    '*  Enable the "OK" button if the specified information is valid.
    '*************************************************************************
    Private Sub txtDescription_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtDescription.TextChanged
        mbEdited = True
        EnableOKButton()
    End Sub

    '*************************************************************************
    '* Name: txtAddress_TextChanged
    '* Parameters:
    '*  sender: 
    '*      See .NET documentation for more details on sender.
    '*  e: See .NET documentation for more details on System.EventArgs.
    '* Remarks:
    '*  Enable the "OK" button if the specified information is valid.
    '*************************************************************************
    Private Sub txtAddress_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtAddress.TextChanged
        mbEdited = True
        EnableOKButton()
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click

        ' Retest when no test has passed, or when either box changed since the last passing test.
        If mbConnectionTestSucceeded = False Or mbEdited Then
            Try
                TestConnection()
            Catch ex As Exception
                ___BRDebug.Append("Test connection failed:" & ex.Message, DebugMode.Normal, DebugIndent.None)
                MsgBox(ex.Message, MsgBoxStyle.Information Or MsgBoxStyle.OkOnly, My.Application.Info.Title)
                ' Returning without setting DialogResult keeps the dialog open for correction.
                Return
            End Try
        End If

        ' Reached when ServerInfo was never assigned, for example when adding a new server.
        If mServerInfo Is Nothing Then mServerInfo = New ServerInfo

        ' Saved as typed and not trimmed, although emptiness is judged on trimmed text.
        mServerInfo.Description = txtDescription.Text
        mServerInfo.Address = txtAddress.Text

        ' cmdOK has no DialogResult of its own, so the dialog closes only from this line, after a
        ' passing test.
        DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub

    '*********************************************************************
    '* TestConnection 
    '*  Returns: True if connected, false if not.
    '* Test the hardware server connection.
    '* 
    Private Function TestConnection() As Boolean
        ___BRDebug.EnterMethod()

        Me.Cursor = Cursors.WaitCursor

        Dim rCode As HardwareReturnCodeEnum
        Dim oConnection As New Connection(System.Guid.NewGuid.ToString)
        oConnection.AutoSubscribeToLines = False
        Dim bCompleted As Boolean

        mbConnectionTestSucceeded = False

        EnableControls(False)

        oConnection.Server.Address = txtAddress.Text

        bCompleted = False

        ' WaitAll returns after HardwareServerTimeoutMs even if Connect is still running. The task
        ' is not cancelled, so bCompleted is still False at the check below and a timeout is
        ' reported. An exception in the task is rethrown here, after the controls are back.
        Try
            System.Threading.Tasks.Task.WaitAll(New System.Threading.Tasks.Task() { _
                System.Threading.Tasks.Task.Factory.StartNew( _
                Sub()
                    rCode = oConnection.Connect()
                    oConnection.Disconnect()
                    bCompleted = True
                End Sub)}, HardwareServerTimeoutMs)
        Finally
            Me.Cursor = Cursors.Default

            EnableControls(True)
        End Try

        If (bCompleted = True) Then
            If rCode <> HardwareReturnCodeEnum.e_Ok Then
                ' StrDup puts a blank line between the message and the connection's last error.
                Throw New System.IO.IOException("The connection test failed with the following error:" & StrDup(2, vbCrLf) & oConnection.LastError)
            End If
        Else
            ' Dividing with / gives a Double, so 10000 ms reads as "10 seconds".
            Throw New TimeoutException("The connection test timed out after " & _
             HardwareServerTimeoutMs / 1000 & " seconds while attempting to connect.")
        End If

        ' Failures leave only by exception, so reaching this line means the test passed and the
        ' function only ever returns True.
        mbConnectionTestSucceeded = ((rCode = HardwareReturnCodeEnum.e_Ok) AndAlso (bCompleted = True))

        ' Cleared only after a passing test, so OK can skip retesting until the text changes
        ' again.
        mbEdited = False

        ___BRDebug.ExitMethod()

        Return (rCode = HardwareReturnCodeEnum.e_Ok)
    End Function

    Private Sub cmdTestConnection_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdTestConnection.Click

        Try

            TestConnection()

            MsgBox("Successfully connected to Hardware Server." & _
               "  Test succeeded.", MsgBoxStyle.Information Or MsgBoxStyle.OkOnly, My.Application.Info.Title)

        Catch ex As Exception
            ___BRDebug.Append("Test connection failed:" & ex.Message, DebugMode.Normal, DebugIndent.None)
            MsgBox(ex.Message, MsgBoxStyle.Information Or MsgBoxStyle.OkOnly, My.Application.Info.Title)
            Return
        End Try

    End Sub

    Private Sub EnableControls(ByRef bEnable As Boolean)
        lblDescription.Enabled = bEnable
        txtDescription.Enabled = bEnable
        lblAddress.Enabled = bEnable AndAlso IsNew
        txtAddress.Enabled = bEnable AndAlso IsNew
        cmdOK.Enabled = bEnable
        If bEnable Then EnableOKButton()
        cmdCancel.Enabled = bEnable
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        DialogResult = System.Windows.Forms.DialogResult.Cancel
    End Sub

    Private Sub txtDescription_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtDescription.GotFocus
        'Ensures that the SelectAll method succeeds.  For whatever reason, if this is removed, then
        'Tab key selection of this textbox of text in it fails... due to timing oddities.
        Me.BeginInvoke(New System.Action(Sub() txtDescription.SelectAll()))
    End Sub

    Private Sub txtAddress_GotFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtAddress.GotFocus
        'Ensures that the SelectAll method succeeds.  For whatever reason, if this is removed, then
        'Tab key selection of this textbox of text in it fails... due to timing oddities.
        Me.BeginInvoke(New System.Action(Sub() txtAddress.SelectAll()))
    End Sub

    Private Sub frmHardwareServer_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' IsNew must be set before the form loads. For an existing server only the description can
        ' be edited.
        lblAddress.Enabled = IsNew
        txtAddress.Enabled = IsNew
    End Sub
End Class
