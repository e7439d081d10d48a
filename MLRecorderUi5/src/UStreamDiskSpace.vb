''' <summary>
''' A bar showing how much of the drive the log's production, standard and archive audio will
''' take, one after the other, each in its own colour.
''' </summary>
Public Class UStreamDiskSpace
    Inherits UserControl

    Private mProduction As Long
    Private mStandard As Long
    Private mArchive As Long
    Private mDriveTotal As Long

    Public Sub New()
        Me.DoubleBuffered = True
    End Sub

    ''' <summary>
    ''' Sets the bytes each stage needs and the drive's size, and redraws the bar.
    ''' </summary>
    Public Sub UpdateValues(production As Long, standard As Long, archive As Long, driveTotal As Long)
        mProduction = production
        mStandard = standard
        mArchive = archive
        mDriveTotal = driveTotal
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        If mDriveTotal <= 0 Then Exit Sub
        Dim x As Single = 0
        For Each part In {Tuple.Create(mProduction, Color.SteelBlue), Tuple.Create(mStandard, Color.Orange), Tuple.Create(mArchive, Color.SeaGreen)}
            Dim width As Single = CSng(ClientSize.Width * part.Item1 / mDriveTotal)
            Using brush As New SolidBrush(part.Item2)
                e.Graphics.FillRectangle(brush, x, 0, width, ClientSize.Height)
            End Using
            x += width
        Next
    End Sub

End Class
