' Draws a custom button whose background is a vertical two-colour gradient, picked from the
' selected and hover flags, with an optional 16x16 image centred on top. The mouse, resize and
' Selected handlers change these flags and call Invalidate, so every change goes through one
' repaint in OnPaintBackground. The background is painted first and the image second, so the image
' stays visible. A click raises ItemSelected but never changes Selected itself.
Imports System.Drawing.Drawing2D

Partial Friend Class FancyButton

    Public Event ItemSelected(ByVal sender As Object, ByVal e As EventArgs)

    Public Sub New()
        MyBase.New()
        '
        '  default properties
        '
        _Selected = False
        _Hover = False

        'This call is required by the Component Designer.
        InitializeComponent()
    End Sub
    Private _Selected As Boolean
    Public Property Selected() As Boolean
        Get
            Return _Selected
        End Get
        Set(ByVal value As Boolean)
            ' The button is repainted at once in the new colours.
            _Selected = value
            Me.Invalidate()
        End Set
    End Property
    Private _Hover As Boolean
    Private _Image As Bitmap
    Public Property Image() As Bitmap
        Get
            Return _Image
        End Get
        Set(ByVal value As Bitmap)
            ' No repaint is queued here, so a new image only shows at the next repaint, such as a
            ' hover change or resize.
            _Image = value
        End Set
    End Property
    Private Sub FancyButton_MouseEnter(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.MouseEnter
        _Hover = True
        Me.Invalidate()
    End Sub
    Private Sub FancyButton_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.MouseLeave
        _Hover = False
        Me.Invalidate()
    End Sub
    Private Sub FancyButton_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        ' Pressing keeps the hover colours even if MouseEnter was missed; MouseUp below leaves
        ' _Hover as it is and only repaints.
        _Hover = True
        Me.Invalidate()
    End Sub
    Private Sub FancyButton_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseUp
        Me.Invalidate()
    End Sub
    Private Sub FancyButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Click
        ' Raised on each click with the button as sender; any change to Selected is left to the
        ' handler.
        RaiseEvent ItemSelected(Me, New EventArgs)
    End Sub
    Private Sub FancyButton_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Resize
        Me.Invalidate()
    End Sub
    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)

        MyBase.OnPaintBackground(e)

        '
        '  draw the background
        '
        DrawBackground(e.Graphics)

        '
        '  draw the image
        '
        DrawImage(e.Graphics)

    End Sub
    Private Sub DrawImage(ByVal g As Graphics)
        '
        '  nothing to draw without an image
        '
        If (_Image Is Nothing) Then
            Return
        End If
        '
        '  draw the icon
        '
        g.SmoothingMode = SmoothingMode.AntiAlias
        ' The image is drawn at a fixed 16x16 centred size: for Width 40 and Height 30 the
        ' rectangle starts at (12, 7).
        g.DrawImage(_Image, New Rectangle(CInt((Me.Width / 2) - 8), CInt((Me.Height / 2) - 8), 16, 16))
    End Sub
    Private Sub DrawBackground(ByVal g As Graphics)
        '
        '  draws the background
        '
        Dim _clr1 As Color
        Dim _clr2 As Color
        ' The four branches cover every flag combination, so both colours are always set before
        ' the fill.
        If (_Selected And _Hover) Then
            '
            '  selected, hover
            '
            _clr1 = Color.FromArgb(239, 130, 8)
            _clr2 = Color.FromArgb(255, 223, 132)
        ElseIf (_Selected And Not _Hover) Then
            '
            '  selected, no hover
            '
            _clr1 = Color.FromArgb(255, 235, 156)
            _clr2 = Color.FromArgb(247, 154, 25)
        ElseIf (Not _Selected And _Hover) Then
            '
            '  not selected, hover
            '
            _clr1 = Color.FromArgb(255, 255, 231)
            _clr2 = Color.FromArgb(255, 195, 90)
        ElseIf (Not _Selected And Not _Hover) Then
            '
            '  not selected, no hover
            '
            _clr1 = Color.FromArgb(200, 220, 250)
            _clr2 = Color.FromArgb(130, 170, 225)
        End If
        ' The brush runs from y 0 to y Height, so _clr1 is at the top edge and _clr2 at the
        ' bottom, and each row has one colour.
        g.FillRectangle(New LinearGradientBrush(New Point(0, 0), New Point(0, Me.Height), _clr1, _clr2), New RectangleF(0, 0, Width, Height))
    End Sub

End Class
