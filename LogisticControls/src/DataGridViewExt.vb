''' <summary>
''' Paints like a normal DataGridView, but if painting throws, the exception is dropped and another
''' repaint is requested.
''' </summary>
Public Class DataGridViewExt : Inherits DataGridView

  Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
    Try
      MyBase.OnPaint(e)
    Catch ex As Exception
      Me.Invalidate()
    End Try

  End Sub
End Class
