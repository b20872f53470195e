' Paints an image from a Windows metafile embedded in the assembly onto a panel that accepts a
' transparent background colour, loading the resource again on every paint.
Imports System.IO
Imports System.Reflection

Public Class clsPanelJCI
    Inherits System.Windows.Forms.Panel

    Public Sub New()
        MyBase.New()
        Me.SetStyle(ControlStyles.SupportsTransparentBackColor, True)
    End Sub 'New
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)


        ' Accéder à votre image Metafile 
        Dim thisExe As System.Reflection.Assembly
        thisExe = System.Reflection.Assembly.GetAssembly(Me.GetType())
        ' The image must be embedded under exactly this name. It is drawn at offset 0,2, one pixel
        ' left of clsPanelBIS, scaled into 755 by 1240 pixels, and released after drawing.
        Dim file As System.IO.Stream = thisExe.GetManifestResourceStream("Logistic.Controls.imgJCI.wmf")
        Dim mf As System.Drawing.Imaging.Metafile = New System.Drawing.Imaging.Metafile(file)

        e.Graphics.DrawImage(mf, 0, 2, 755, 1240)
        mf.Dispose()
        file.Close()

    End Sub


End Class
