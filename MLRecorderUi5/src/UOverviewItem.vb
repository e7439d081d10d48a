Imports GaldeLio.MLCore5

''' <summary>
''' A tile in the main window's overview: the log's name on the colour of its recording state,
''' green while it records, red when stopped and grey while its state is unknown.
''' </summary>
Public Class UOverviewItem
    Inherits UserControl

    Private WithEvents mStream As UIStream

    Public Sub New()
        Me.Size = New Size(150, 22)
        Me.Margin = New Padding(2)
        Me.BackColor = Color.Gray
        Me.ForeColor = Color.White
        Me.DoubleBuffered = True
    End Sub

    Public Property Stream As UIStream
        Get
            Return mStream
        End Get
        Set(value As UIStream)
            mStream = value
            Invalidate()
        End Set
    End Property

    Private Sub mStream_RecordingStarted(sender As Object, e As EventArgs) Handles mStream.RecordingStarted
        Me.BackColor = Color.Green
    End Sub

    Private Sub mStream_RecordingStopped(sender As Object, e As EventArgs) Handles mStream.RecordingStopped
        Me.BackColor = Color.Maroon
    End Sub

    Private Sub mStream_RecordingUnknown(sender As Object, e As EventArgs) Handles mStream.RecordingUnknown
        Me.BackColor = Color.Gray
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        If mStream Is Nothing Then Exit Sub
        TextRenderer.DrawText(e.Graphics, mStream.BaseStream.Name, Me.Font, Me.ClientRectangle, Me.ForeColor,
                              TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis Or TextFormatFlags.SingleLine)
    End Sub

End Class
