Imports GaldeLio.HardwareServiceCore5

''' <summary>
''' Picks a line of a hardware server by its device and line numbers, and names it: for a log, an input line
''' that it captures and shows under its local name and colour; for the silence alarm (outputLine), the line
''' that it pulses.
''' </summary>
Public Class frmHardwareLine

    ''' <summary>
    ''' The servers are in the same order as cboServer's items, so the box's selected index is also
    ''' an index into this list.
    ''' </summary>
    Private ReadOnly mServers As List(Of ServerInfo)

    Public Sub New(servers As List(Of ServerInfo), outputLine As Boolean)

        ' This call is required by the designer.
        InitializeComponent()

        mServers = servers
        cboServer.Items.AddRange(servers.Select(Function(s) CObj(s.Description & " (" & s.Address & ")")).ToArray)
        ' The list needs at least one server; the first one stays selected until ServerReference
        ' picks another.
        cboServer.SelectedIndex = 0
        ' For an output line, the local name, colour, capture and display controls are hidden.
        For Each ctl As Control In {lblLocalName, txtLocalName, lblColour, pnlColour, chkCapture, chkDisplay}
            ctl.Visible = Not outputLine
        Next

    End Sub

    Public ReadOnly Property Server As ServerInfo
        Get
            Return mServers(cboServer.SelectedIndex)
        End Get
    End Property

    Public WriteOnly Property ServerReference As Integer
        Set(value As Integer)
            ' A reference that no server has makes FindIndex return -1, which Math.Max turns into
            ' 0, so the first server is selected.
            cboServer.SelectedIndex = Math.Max(0, mServers.FindIndex(Function(s) s.Reference = value))
        End Set
    End Property

    Public Property DeviceIndex As Integer
        Get
            ' Val reads only the leading number of the text, so "12abc" gives 12 and an empty box
            ' gives 0; CInt then rounds, so "3.6" gives 4.
            Return CInt(Val(txtDeviceIndex.Text))
        End Get
        Set(value As Integer)
            txtDeviceIndex.Text = CStr(value)
        End Set
    End Property

    Public Property DeviceName As String
        Get
            ' Spaces around the name are trimmed from what is returned, but the box itself keeps
            ' them.
            Return txtDeviceName.Text.Trim
        End Get
        Set(value As String)
            txtDeviceName.Text = value
        End Set
    End Property

    Public Property LineIndex As Integer
        Get
            ' This reads the text the same way as DeviceIndex: "7x" gives 7 and an empty box gives
            ' 0.
            Return CInt(Val(txtLineIndex.Text))
        End Get
        Set(value As Integer)
            txtLineIndex.Text = CStr(value)
        End Set
    End Property

    Public Property LineName As String
        Get
            Return txtLineName.Text.Trim
        End Get
        Set(value As String)
            txtLineName.Text = value
        End Set
    End Property

    Public Property LocalName As String
        Get
            Return txtLocalName.Text.Trim
        End Get
        Set(value As String)
            txtLocalName.Text = value
        End Set
    End Property

    Public Property Colour As Color
        Get
            ' The chosen colour is held only as the panel's background colour.
            Return pnlColour.BackColor
        End Get
        Set(value As Color)
            pnlColour.BackColor = value
        End Set
    End Property

    Public Property CaptureEnabled As Boolean
        Get
            Return chkCapture.Checked
        End Get
        Set(value As Boolean)
            chkCapture.Checked = value
        End Set
    End Property

    Public Property DisplayEnabled As Boolean
        Get
            Return chkDisplay.Checked
        End Get
        Set(value As Boolean)
            chkDisplay.Checked = value
        End Set
    End Property

    Private Sub pnlColour_Click(sender As Object, e As EventArgs) Handles pnlColour.Click
        ' The dialog opens on the current colour, and cancelling it leaves the panel as it was.
        dlgColour.Color = pnlColour.BackColor
        If dlgColour.ShowDialog(Me) = DialogResult.OK Then pnlColour.BackColor = dlgColour.Color
    End Sub

End Class
