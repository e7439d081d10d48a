Imports System.Drawing.Imaging


''' <summary>
''' Bar whose lower part shows VUImage in full colour, in proportion to Value, over a
''' half-transparent copy of the whole image.
''' </summary>
Public Class MLRecorderPeakBar

    'a value in range [0..1] that dictates the proportion of the bar that shows color
    'color is displayed using the bottom percentage of this usercontrol
    Private mfValue As Double
    Private mSourceRect As Rectangle
    Private mDestRect As Rectangle
    Private _opacityAttr As ImageAttributes

    Private _image As Image

    ''' <summary>
    ''' Assign an image to display on the VU Meter
    ''' </summary>
    ''' <value>The drawing image.</value>
    Public Property VUImage() As Image
        Get
            Return _image
        End Get
        Set(ByVal value As Image)
            _image = value
        End Set
    End Property

    ''' <summary>
    ''' The percentage between 0.0 and 1.0 that decides how much the VU meter should be filled
    ''' </summary>
    ''' <value>The value in % to be displayed on this peak bar</value>
    Public Property Value() As Double
        Get
            Return mfValue
        End Get
        Set(ByVal value As Double)
            ' Only a changed value repaints. NaN is stored as 0 so the paint maths stays finite.
            If (value.CompareTo(mfValue) <> 0) Then
                mfValue = value

                If Equals(mfValue, Double.NaN) Then
                    mfValue = 0
                End If

                Try

                    ' Invoke runs Refresh on the control's UI thread, so Value may be set from an
                    ' audio thread. If the repaint fails, the new value is still kept.
                    Invoke(Sub()
                               Refresh()

                           End Sub)

                Catch ex As Exception

                End Try

            End If
        End Set
    End Property

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Double buffering with all painting in Paint stops flicker at frequent updates.
        ' ResizeRedraw repaints the full height on resize.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or _
                 ControlStyles.OptimizedDoubleBuffer Or _
                 ControlStyles.UserPaint Or _
                 ControlStyles.ResizeRedraw, True)

        ' X never changes after this; Paint only sets Y, Width and Height.
        mSourceRect.X = 0
        mDestRect.X = 0

        'Setup the opacity attributes for the background
        Dim mx As New ColorMatrix()
        ' Matrix33 scales alpha, so the background is drawn at half opacity.
        mx.Matrix33 = 0.5
        _opacityAttr = New ImageAttributes()
        _opacityAttr.SetColorMatrix(mx, ColorMatrixFlag.[Default], ColorAdjustType.Bitmap)

    End Sub


    Private Sub MLRecorderPeakBar_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Try

            If Not _image Is Nothing Then

                'Source Rect is used for cropping the bar image
                With mSourceRect
                    ' The top of the crop comes from the image's height and the control's height
                    ' is scaled to match. Example: image height 200 and Value 0.25 give Y 150,
                    ' Height 50. Client height 100 gives dest Y 75, Height 25.
                    .Y = (_image.Height - _image.Height * (mfValue))
                    .Width = _image.Width
                    .Height = _image.Height - .Y
                End With

                With mDestRect
                    Dim fHeight = (ClientSize.Height * mfValue)

                    'DestRect defines how much the cropped bar is shown/ stretched out on screen
                    .Y = (ClientSize.Height - fHeight)
                    ' Width matches the control's width, as the background below is stretched.
                    .Width = ClientSize.Width
                    .Height = fHeight
                End With

                ' Draw the half-transparent background
                e.Graphics.DrawImage(_image, Me.DisplayRectangle, 0, 0, _image.Width, _image.Height, GraphicsUnit.Pixel, _opacityAttr)

                'draw the cropped version
                e.Graphics.DrawImage(_image, mDestRect, mSourceRect, GraphicsUnit.Pixel)

            End If

        Catch ex As Exception

        End Try

    End Sub

    Private Sub MLRecorderPeakBar_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Me.BackColor = Color.Black
    End Sub

End Class
