''' <summary>
''' Draws a millimetre ruler across its width, converting millimetres to pixels with the device DPI
''' and scaling them by Razmera, which repaints the ruler when it is set.
''' </summary>
Public Class HorizontalRuler
    Inherits System.Windows.Forms.Control

    ''' <summary>
    ''' Values above 1.0 spread the ticks further apart, so fewer fit.
    ''' </summary>
    Private _Razmera As Double = 1.0

    Public Property Razmera() As Double
        Get
            Return _Razmera
        End Get
        Set(value As Double)
            _Razmera = value
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics

        g.SetClip(Me.ClientRectangle)

        Dim okvir As RectangleF = g.ClipBounds
        ' For example, 400 px at 96 DPI gives 105.83 mm.
        Dim SirinaMilimetara As Double = okvir.Width / g.DpiX * 25.4

        ' Counts in half-millimetres: 105.83 / 1.0 * 2 gives 212.
        Dim UkupnoPolumilimetara As Integer = CInt(SirinaMilimetara / _Razmera * 2.0)

        Dim x As Integer
        Dim olovka As New Pen(ForeColor, 1)
        Dim cetka As New SolidBrush(ForeColor)

        For i As Integer = 0 To UkupnoPolumilimetara Step 5

            ' Računanje vrijednosti koordinate x
            x = CInt(MilimeterToPixelWidth(i / 2.0, g) * _Razmera)

            ' i steps by 5 half-mm: a multiple of 20 gives a long labelled tick each 10 mm, i = 10
            ' a medium tick, and odd i a short one.
            If i Mod 2 = 0 Then
                If i Mod 4 = 0 Then
                    g.DrawLine(olovka, x, 1, x, 18)
                    ' i / 20 gives centimetres, so i = 40 is labelled 2.
                    g.DrawString(CStr(i / 20.0), Font, cetka, x, 0)
                Else
                    g.DrawLine(olovka, x, 15, x, 18)
                End If
            Else
                g.DrawLine(olovka, x, 17, x, 18)
            End If
        Next
        olovka.Dispose()
        cetka.Dispose()
    End Sub

    Private Function MilimeterToPixelWidth(value As Double, gr As Graphics) As Integer
        ' Rounds up before Razmera scales: 10 mm at 96 DPI gives 37.8, which becomes 38 px.
        Return CInt(Math.Ceiling(value / 25.4 * gr.DpiX))
    End Function

    Private Function MilimeterToPixelHeight(value As Double, gr As Graphics) As Integer
        Return CInt(Math.Ceiling(value / 25.4 * gr.DpiY))
    End Function

    Protected Overrides Sub OnResize(e As EventArgs)
        ' Fixed at 20 px so the 18-px ticks fit.
        Height = 20
        Invalidate()
    End Sub

End Class
