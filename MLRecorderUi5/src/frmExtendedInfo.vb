' Shows named values pulled from ParentUIStream as a two-column list of labels that refreshes on a
' timer. On load it fetches the names once and builds one name label and one value label per name.
' Each value label's Tag holds its name, which is how later updates find it. The timer starts once
' the form is shown, and each tick fetches name/value pairs and passes them to SetInfo. Closing
' stops the timer and saves the window position.
Imports System.Threading
Imports GaldeLio.MLCore5
Imports GaldeLio.HardwareServiceCore5

Public Class frmExtendedInfo
    Implements IUiCallbackEndpoint

#Region " Constructors"
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
#End Region

#Region " Properties "

    Public Property LogId As Integer = 0
    Public Property ParentUIStream() As UUIStream

#End Region

#Region " Methods "
    ''' <summary>
    ''' Rows stack down from y=3, each placed one label height plus 5 below the last. A second pass
    ''' then lines the columns up: name labels all take the widest name width, and value labels
    ''' start 5 pixels to its right (widest 100 gives values at x=105). If anything throws, the
    ''' panel is cleared so no half-built rows remain.
    ''' </summary>
    Public Sub SetInfoNames(ByRef items As List(Of String))
        ___BRDebug.EnterMethod()
        Try
            Dim MaxWidth As Integer = 0
            Dim MaxHeight As Integer = 3
            For Each item As String In items
                Dim lbl As New Label
                lbl.Top = MaxHeight
                lbl.Left = 2
                lbl.TextAlign = ContentAlignment.MiddleRight
                lbl.Text = item & ":"
                lbl.BorderStyle = BorderStyle.FixedSingle
                lbl.Refresh()
                If lbl.Width > MaxWidth Then
                    MaxWidth = lbl.Width
                End If
                pnlItems.Controls.Add(lbl)
                Dim lblValue As New Label
                lblValue.TextAlign = ContentAlignment.MiddleLeft
                lblValue.Top = lbl.Top
                lblValue.Left = CInt(pnlItems.Width / 2)
                lblValue.BackColor = Color.White
                lblValue.Text = "Pending..."
                ' A non-null Tag marks a value label: the layout passes and SetInfo tell values
                ' from names by it alone.
                lblValue.Tag = item
                lblValue.BorderStyle = BorderStyle.FixedSingle
                pnlItems.Controls.Add(lblValue)
                MaxHeight = MaxHeight + lbl.Height + 5
            Next
            For Each lbl As Label In pnlItems.Controls.OfType(Of Label)
                If lbl.Tag IsNot Nothing Then
                    lbl.Left = MaxWidth + 5
                Else
                    lbl.Width = MaxWidth
                End If
            Next

            ' Stretches the value labels to the panel edge at once, without waiting for a real
            ' resize.
            frmExtendedInfo_Resize(Me, EventArgs.Empty)
        Catch ex As Exception
            pnlItems.Controls.Clear()
            ___BRDebug.Append(ex.Message, DebugMode.Normal, DebugIndent.None)
        End Try
        ___BRDebug.ExitMethod()
    End Sub

    ''' <summary>
    ''' Widens each value label to reach the panel's right edge, keeping 21 pixels clear when the
    ''' vertical scrollbar shows and 5 otherwise. For example, a 400-wide panel with Left=105 and no
    ''' scrollbar gives width 290.
    ''' </summary>
    Private Sub ResizeValueLabels()
        For Each lbl As Label In pnlItems.Controls.OfType(Of Label)
            If lbl.Tag IsNot Nothing Then
                lbl.AutoSize = False
                If pnlItems.VerticalScroll.Visible Then
                    lbl.Width = pnlItems.Width - lbl.Left - 21
                Else
                    lbl.Width = pnlItems.Width - lbl.Left - 5
                End If
                lbl.Refresh()
            End If
        Next
    End Sub

#End Region

#Region " Form Events "

    Private Sub frmExtendedInfo_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Stopped first so no tick can run while the form closes.
        tmrInfo.Stop()
        WriteWindowPosition(Me, "SOFTWARE\GaldeLio\Myriad Logging v5\ExtendedInfo")
    End Sub

    Private Sub frmExtendedInfo_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        ResizeValueLabels()
    End Sub

    Private Sub frmExtendedInfo_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        tmrInfo.Start()
    End Sub

#End Region

#Region "Control Events"

    Private Sub cmdClose_Click(sender As Object, e As EventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub

    Private Sub frmExtendedInfo_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' ParentUIStream must be set before the form loads. The labels are built here, before
        ' Shown starts the timer, so the first update has labels to fill.
        Dim items As List(Of String) = ParentUIStream.GetExtendedInfoNames
        Me.SetInfoNames(items)
    End Sub

    Private Sub tmrInfo_Tick(sender As Object, e As EventArgs) Handles tmrInfo.Tick
        ' Stopping the timer keeps ticks from piling up while the fetch runs. Fetch errors are
        ' ignored, so the timer always restarts.
        tmrInfo.Stop()
        Try
            SetInfo(ParentUIStream.GetExtendedInfo)
        Catch ex As Exception

        End Try
        tmrInfo.Start()
    End Sub

    Public Sub HardwareEvents(e As GaldeLio.MLCore5.GenericEventArgs(Of Tuple(Of Date, GaldeLio.HardwareServiceCore5.HardwareEventArgs))) Implements GaldeLio.MLCore5.IUiCallbackEndpoint.HardwareEvents

    End Sub
    Public Sub MetadataChanged(strMetadata As String) Implements GaldeLio.MLCore5.IUiCallbackEndpoint.MetadataChanged

    End Sub
    Public Sub NewMessage(strMessage As String) Implements GaldeLio.MLCore5.IUiCallbackEndpoint.NewMessage

    End Sub
    Public Sub NewSegment(Path As String) Implements GaldeLio.MLCore5.IUiCallbackEndpoint.NewSegment

    End Sub
    Public Sub ServiceStopping() Implements GaldeLio.MLCore5.IUiCallbackEndpoint.ServiceStopping

    End Sub
    Public Sub HardwareStates(e As List(Of CurrentHardwareState)) Implements GaldeLio.MLCore5.IUiCallbackEndpoint.HardwareStates

    End Sub
    Public Sub LogStateChanged(state As LogState) Implements GaldeLio.MLCore5.IUiCallbackEndpoint.LogStateChanged

    End Sub

    ''' <summary>
    ''' Each pair sets the text of the value label whose Tag equals its name, and pairs with unknown
    ''' names change nothing. On any error, every value label shows "Not available.". Being Async
    ''' Sub, this returns to its caller at the Await.
    ''' </summary>
    Public Async Sub SetInfo(items As List(Of Tuple(Of String, String)))
        ___BRDebug.EnterMethod()
        Dim Start As Integer = My.Computer.Clock.TickCount
        pnlServiceConnection.BackColor = Color.LimeGreen
        pnlServiceConnection.Refresh()
        Try
            Dim MaxWidth As Integer = 0
            For Each item As Tuple(Of String, String) In items
                For Each lbl As Label In pnlItems.Controls.OfType(Of Label)
                    If lbl.Tag IsNot Nothing AndAlso lbl.Tag = item.Item1 Then
                        lbl.Text = item.Item2
                        If lbl.Width > MaxWidth Then
                            MaxWidth = lbl.Width
                        End If
                    End If
                Next
            Next
            ResizeValueLabels()
        Catch ex As Exception
            ___BRDebug.Append(ex.Message, DebugMode.Normal, DebugIndent.None)
            For Each lbl As Label In pnlItems.Controls.OfType(Of Label)
                If lbl.Tag IsNot Nothing Then
                    lbl.Text = "Not available."
                End If
            Next
        End Try
        Dim [End] As Integer = My.Computer.Clock.TickCount
        ' TickCount is in milliseconds, so the green light stays on for at least 200 ms: an update
        ' taking 50 ms waits another 150.
        If [End] - Start < 200 Then
            Await Tasks.Task.Delay(200 - ([End] - Start))
        End If

        pnlServiceConnection.BackColor = Color.FromArgb(224, 224, 224)
        pnlServiceConnection.Refresh()
        ___BRDebug.ExitMethod()
    End Sub

#End Region

End Class
