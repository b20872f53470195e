Public Class HorizontalRuler
    Inherits System.Windows.Forms.Control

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

        ' Resetting the clip makes ClipBounds the full ruler, even on a partial repaint.
        g.SetClip(Me.ClientRectangle)

        Dim rectY As RectangleF = g.ClipBounds
        Dim Height As Double = rectY.Height / g.DpiY * 25.4
        ' 960 px at 96 dpi is 254 mm.
        Dim Width As Double = rectY.Width / g.DpiX * 25.4

        ' Counts half-millimetres: 254 mm at scale 1.0 gives 508.
        Dim UkupnoMilimetra As Integer = CInt(Width / _Razmera * 2.0)

        Dim j As Integer
        Dim olovka As New Pen(ForeColor, 1)
        Dim cetka As New SolidBrush(ForeColor)

        ' Step 5 puts a tick every 2.5 mm.
        For i As Integer = 0 To UkupnoMilimetra Step 5

            ' Računanje vrijednosti koordinate x
            j = CInt(MilimeterToPixelWidth(i / 2.0, g) * _Razmera)

            ' Long, labelled ticks fall every centimetre and medium ticks every 5 mm.
            If i Mod 2 = 0 Then
                If i Mod 4 = 0 Then
                    Dim t As Graphics = CreateGraphics()
                    t.Dispose()
                    g.DrawLine(olovka, j, 1, j, 18)
                    g.DrawString(CStr(i / 20.0), Font, cetka, j, 0)
                Else
                    g.DrawLine(olovka, j, 15, j, 18)
                End If
            Else
                g.DrawLine(olovka, j, 17, j, 18)
            End If
        Next
        olovka.Dispose()
        cetka.Dispose()
    End Sub

    Private Function MilimeterToPixelWidth(value As Double, gr As Graphics) As Integer
        Return CInt(Math.Ceiling(value / 25.4 * gr.DpiX))
    End Function

    Private Function MilimeterToPixelHeight(value As Double, gr As Graphics) As Integer
        Return CInt(Math.Ceiling(value / 25.4 * gr.DpiY))
    End Function

    Protected Overrides Sub OnResize(e As EventArgs)
        Height = 20
        Invalidate()
    End Sub

End Class
