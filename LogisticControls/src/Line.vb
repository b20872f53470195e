' Draws a straight horizontal or vertical line as a non-focusable control, using the fore color, a
' thickness and a dash style. The thickness fixes one dimension of the control, and the Resize
' handler keeps forcing that dimension back, so only the length can change. The line is painted
' across the middle of the thickness. Changing the thickness, dash style or fore color repaints
' it.
Imports System.Windows.Forms

Public Class Line
    Inherits Control


    ''' <summary>
    ''' _Horizontalna and _Vertikalna are kept opposite by the Horizontalna setter; painting reads
    ''' one and Resize reads the other, and they agree only because of that.
    ''' </summary>
    Private _Horizontalna As Boolean = True
    Private _Vertikalna As Boolean = False
    Private _Sirina As Integer = 1
    Private _style As System.Drawing.Drawing2D.DashStyle = System.Drawing.Drawing2D.DashStyle.Solid

    Public Sub New()
        Me.TabStop = False
    End Sub

    Public Property Horizontalna() As Boolean
        Get
            Return _Horizontalna
        End Get
        Set(ByVal Value As Boolean)
            _Horizontalna = Value
            _Vertikalna = Not Value
        End Set
    End Property

    Public Property Style() As System.Drawing.Drawing2D.DashStyle
        Get
            Return _style
        End Get
        Set(ByVal Value As System.Drawing.Drawing2D.DashStyle)
            _style = Value
            Invalidate()
        End Set
    End Property

    Public Property Sirina() As Integer
        Get
            Return _Sirina
        End Get
        Set(ByVal Value As Integer)
            _Sirina = Value
            ' For thickness 3 on a horizontal line, Height becomes 3 and Width is raised to at
            ' least 20 so the line stays visible. The line is then drawn at y = 3 \ 2 = 1.
            If _Vertikalna Then
                Me.Width = _Sirina
                If Me.Height < 20 Then Me.Height = 20
            Else
                Me.Height = _Sirina
                If Me.Width < 20 Then Me.Width = 20
            End If
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)

        MyBase.OnPaint(e)
        Dim grafika As System.Drawing.Graphics = e.Graphics
        Dim pen As New System.Drawing.Pen(ForeColor, _Sirina)
        pen.DashStyle = _style

        If _Vertikalna Then
            grafika.DrawLine(pen, _Sirina \ 2, 0, _Sirina \ 2, Me.Height)
        Else
            grafika.DrawLine(pen, 0, _Sirina \ 2, Me.Width, _Sirina \ 2)
        End If
        pen.Dispose()


    End Sub

    Private Sub Line_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        If _Horizontalna Then
            Me.Height = _Sirina
        Else
            Me.Width = _Sirina
        End If
        Invalidate()
    End Sub
    Private Sub Line_ForeColorChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ForeColorChanged
        Invalidate()
    End Sub
End Class
