Imports System.Reflection

' Windows Forms under Mono wants its controls on one thread at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The host the tests play: a shown form, and the calls and messages the framework hands a control.
''' </summary>
Friend Module Domacin

    Friend Const WM_MOUSEMOVE As Integer = &H200, WM_LBUTTONDOWN As Integer = &H201, WM_LBUTTONUP As Integer = &H202
    Friend Const WM_RBUTTONDOWN As Integer = &H204, WM_CHAR As Integer = &H102

    Friend Function Forma(ParamArray kontrole() As Control) As Form
        Dim f As New Form() With {.StartPosition = FormStartPosition.Manual, .Location = New Point(0, 0), .ClientSize = New Size(600, 420)}
        f.Controls.AddRange(kontrole)
        f.Show()
        Application.DoEvents()
        Return f
    End Function

    ''' <summary>
    ''' Calls a protected member by name the way the framework calls it (virtually).
    ''' </summary>
    Friend Function Pozovi(o As Object, ime As String, ParamArray args() As Object) As Object
        Dim t As Type = o.GetType()
        While t IsNot Nothing
            For Each m As MethodInfo In t.GetMethods(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly)
                Dim p() As ParameterInfo = m.GetParameters()
                If m.Name = ime AndAlso p.Length = args.Length AndAlso
                   Enumerable.Range(0, p.Length).All(Function(i) args(i) Is Nothing OrElse If(p(i).ParameterType.IsByRef, p(i).ParameterType.GetElementType(), p(i).ParameterType).IsInstanceOfType(args(i))) Then
                    Return m.Invoke(o, args)
                End If
            Next
            t = t.BaseType
        End While
        Throw New MissingMethodException(ime)
    End Function

    Friend Sub Mis(c As Control, poruka As Integer, x As Integer, y As Integer, Optional dugmad As Integer = 0)
        Pozovi(c, "WndProc", Message.Create(c.Handle, poruka, New IntPtr(dugmad), New IntPtr((y << 16) Or (x And &HFFFF))))
    End Sub

    Friend Sub Klik(c As Control, x As Integer, y As Integer)
        Mis(c, WM_LBUTTONDOWN, x, y, 1)
        Mis(c, WM_LBUTTONUP, x, y)
    End Sub

    Friend Sub Kucaj(c As Control, tekst As String)
        For Each znak As Char In tekst
            Pozovi(c, "WndProc", Message.Create(c.Handle, WM_CHAR, New IntPtr(AscW(znak)), IntPtr.Zero))
        Next
    End Sub

End Module
