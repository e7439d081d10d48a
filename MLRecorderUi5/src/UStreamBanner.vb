''' <summary>
''' The header of a log's panel. The panel paints the log's name and its pending state on it, over
''' the banner image of the log's state, so it is double buffered to repaint without flicker.
''' </summary>
Public Class UStreamBanner
    Inherits Panel

    Public Sub New()
        Me.DoubleBuffered = True
    End Sub

End Class
