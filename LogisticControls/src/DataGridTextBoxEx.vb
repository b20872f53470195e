' Extends TextBox for grid cell editing with an optional focus colour, a locked state,
' numeric-only entry, and arrow or Enter navigation between sibling controls. Keys pass through
' three stages. ProcessKeyMessage moves the caret itself and hands edge cases to the base.
' ProcessKeyEventArgs swallows Enter and Escape characters and turns a typed period into the
' culture's decimal separator. OnKeyPress then filters characters when NumberOnly is set. KeyDown
' moves focus only when the caret sits at an edge or all text is selected, which is exactly when
' ProcessKeyMessage lets an arrow through.
Imports System.Globalization
Imports System.Threading

Public Class DataGridTextBoxEx : Inherits TextBox
  ''' <summary>
  ''' Captured at construction, so FocusColor starts as the initial background until it is set.
  ''' </summary>
  Private _FocusColor As Color = Me.BackColor
  Private _UseFocusColor As Boolean = False
  ''' <summary>
  ''' Holds the colour to restore when focus leaves or Blokirano is cleared. The BackColor setter,
  ''' OnEnter and Blokirano all write it.
  ''' </summary>
  Private _tempBackColor As Color = Me.BackColor
  Private _selectOnEnter As Boolean = False
  Private _NumberOnly As Boolean = False
  Private _BrojDecimala As Integer = 0
  ''' <summary>
  ''' This is a clone of the culture's number format, so setting NumberDecimalDigits here leaves the
  ''' thread culture untouched. It reflects the culture at construction only.
  ''' </summary>
  Private _LocalFormat As NumberFormatInfo = Thread.CurrentThread.CurrentCulture.NumberFormat().Clone()
  Private _AcceptsEnter As Boolean
  Private _Blokirano As Boolean

  Public Property FocusColor() As Color
    Get
      Return Me._FocusColor
    End Get
    Set(ByVal Value As Color)
      Me._FocusColor = Value
    End Set
  End Property

  Public Property UseFocusColor() As Boolean
    Get
      Return Me._UseFocusColor
    End Get
    Set(ByVal Value As Boolean)
      Me._UseFocusColor = Value
    End Set
  End Property

  Public Property SelectOnEnter() As Boolean
    Get
      Return Me._selectOnEnter
    End Get
    Set(ByVal Value As Boolean)
      Me._selectOnEnter = Value
    End Set
  End Property

  Public Property NumberOnly() As Boolean
    Get
      Return Me._NumberOnly
    End Get
    Set(ByVal Value As Boolean)
      Me._NumberOnly = Value
    End Set
  End Property

  Public Property BrojDecimala() As Integer
    Get
      Return Me._BrojDecimala
    End Get
    Set(ByVal Value As Integer)
      Me._BrojDecimala = Value
      ' Keeps the "n" formatting in OnLeave in step with the digit count.
      Me._LocalFormat.NumberDecimalDigits = Value
    End Set
  End Property

  Public Property AcceptsEnter() As Boolean
    Get
      Return Me._AcceptsEnter
    End Get
    Set(ByVal Value As Boolean)
      Me._AcceptsEnter = Value
    End Set
  End Property

  Public Property Blokirano() As Boolean
    Get
      Return Me._Blokirano
    End Get
    Set(ByVal Value As Boolean)
      Me._Blokirano = Value
      If Me._Blokirano Then
        Me._tempBackColor = Me.BackColor
        ' Goes through MyBase because the overridden BackColor setter would store the locked
        ' colour as the one to restore.
        MyBase.BackColor = Me._BojaBlokirano
        Me.ReadOnly = True
        ' Taken out of the tab order so that Tab skips a locked box.
        Me.TabStop = False
      Else
        MyBase.BackColor = Me._tempBackColor
        Me.ReadOnly = False
        Me.TabStop = True
      End If
    End Set
  End Property

  Public Overrides Property BackColor() As Color
    Get
      Return MyBase.BackColor
    End Get
    Set(ByVal Value As Color)
      MyBase.BackColor = Value
      ' An explicitly set colour becomes the one restored later, even while the box is focused or
      ' locked.
      Me._tempBackColor = Value
    End Set
  End Property

  Private _BojaBlokirano As Color

  Public Property BojaBlokirano() As Color
    Get
      Return Me._BojaBlokirano
    End Get
    Set(ByVal Value As Color)
      Me._BojaBlokirano = Value
    End Set
  End Property

  Protected Overrides Function ProcessKeyEventArgs(ByRef m As Message) As Boolean

    ' WParam 13 is the Enter character code, and Msg &H102 is WM_CHAR.
    If m.WParam.Equals(New System.IntPtr(13)) Then
      If Me.Multiline = False And m.Msg = &H102 Then
        ' Returning True consumes the character, so a single-line box never inserts it. Key-down
        ' messages still reach the base and KeyDown.
        Return True
      Else
        Return MyBase.ProcessKeyEventArgs(m)
      End If
    ElseIf m.WParam.Equals(New System.IntPtr(27)) Then
      ' Escape characters are swallowed in every mode.
      If m.Msg = &H102 Then
        Return True
      Else
        Return MyBase.ProcessKeyEventArgs(m)
      End If
    Else
      If Me._NumberOnly = False Then
        Return MyBase.ProcessKeyEventArgs(m)
      Else
        Try
          Dim culture As System.Globalization.CultureInfo = Thread.CurrentThread.CurrentCulture
          If (m.WParam.Equals(New System.IntPtr(46)) And m.Msg = &H102) Then
            Dim separator As Char() = culture.NumberFormat.NumberDecimalSeparator.ToCharArray

            ' Only the first character of the separator is used. Example: under a culture whose
            ' separator is ',', a typed '.' reaches OnKeyPress as ',' (44).
            m.WParam = New System.IntPtr(Asc(separator(0)))
          End If
          Return MyBase.ProcessKeyEventArgs(m)

        Catch ex As Exception
          ' If reading the culture fails, the unchanged message is forwarded.
          Return MyBase.ProcessKeyEventArgs(m)
        End Try
      End If
    End If
  End Function

  Protected Overrides Sub OnEnter(ByVal e As EventArgs)
    MyBase.OnEnter(e)
    If Not Me.DesignMode Then
      If Me._UseFocusColor Then
        Me._tempBackColor = Me.BackColor
        ' MyBase is used so that _tempBackColor keeps the colour from before focus.
        MyBase.BackColor = Me._FocusColor
      End If
      If Me._selectOnEnter Then Me.SelectAll()
    End If
  End Sub

  Protected Overrides Sub OnLeave(ByVal e As EventArgs)
    MyBase.OnLeave(e)
    If Not Me.DesignMode Then
      If Me._UseFocusColor Then MyBase.BackColor = Me._tempBackColor
    End If
    ' Runs even in design mode. Example: with BrojDecimala 2, text 1234.5 under en-US becomes
    ' "1,234.50". With BrojDecimala 0 the text stays as typed.
    If Me._BrojDecimala > 0 And Me._NumberOnly And Me.Text.Trim <> "" And IsNumeric(Me.Text) Then Me.Text = CDbl(Me.Text).ToString("n", Me._LocalFormat)
  End Sub

  ''' <summary>
  ''' Allowed keys are digits, backspace, Enter, Ctrl+C/V/X and one '-' in any position. A separator
  ''' is allowed only once, only after some text, and only when decimals are set.
  ''' </summary>
  Protected Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)
    If Me._NumberOnly Then
      Dim c As Integer = Asc(e.KeyChar)
      Select Case c
        Case 48 To 57, 8, 13, 3, 22, 24   ' Digits, backspace, enter and Ctrl+C/V/X are OK
        Case 45   ' dash 
          ' Checks the whole text, not the selection, so a '-' inside selected text still blocks a
          ' new one.
          If InStr(Me.Text, "-") <> 0 Then c = 0 'Minus 
        Case 46, 44   ' period or comma 
          ' Either separator blocks both, so "1.5" cannot also take a ','.
          If InStr(Me.Text, ".") <> 0 Or InStr(Me.Text, ",") <> 0 Or Me.Text.Trim = "" Or Me._BrojDecimala = 0 Then c = 0
        Case Else     ' All else bad. 
          c = 0
      End Select
      If c = 0 Then
        e.Handled = True
      Else
        e.Handled = False
      End If
    End If
    ' The base still runs, so KeyPress handlers see Handled already set.
    MyBase.OnKeyPress(e)
  End Sub

  Private Sub DataGridTextBoxEx_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
    Select Case e.KeyCode

      Case Keys.Left
        ' Left at caret 0, or with everything selected, moves focus backward (wrapping) instead of
        ' moving the caret. Parent must be set.
        If Me.SelectionLength = Me.Text.Length Or Me.SelectionStart = 0 Then
          Me.Parent.SelectNextControl(Me, False, True, True, True)
        End If
      Case Keys.Right
        If Me.SelectionLength = Me.Text.Length Or Me.SelectionStart = Me.Text.Length Then
          Me.Parent.SelectNextControl(Me, True, True, True, True)
        End If
      Case Keys.Enter
        If Me._AcceptsEnter = False Then
          ' Enter advances focus only in single-line boxes. With AcceptsEnter set, nothing happens
          ' here.
          If Me.Multiline = False Then Me.Parent.SelectNextControl(Me, True, True, True, True)
        Else
          Exit Sub
        End If
    End Select
  End Sub

  Protected Overrides Function ProcessKeyMessage(ByRef m As System.Windows.Forms.Message) As Boolean
    ' Every key message is written to the console.
    Console.WriteLine("ProcessKeyMessage " & m.ToString)
    Console.WriteLine("ProcessKeyMessage " & m.WParam.ToString)
    Console.WriteLine("ProcessKeyMessage " & m.LParam.ToString)
    ' Tab is consumed for every message type and never reaches the base.
    If m.WParam.Equals(New System.IntPtr(Keys.Tab)) Then
      Return True
    ElseIf m.WParam.Equals(New System.IntPtr(Keys.Home)) And m.LParam.ToString <> 327681 Then
      'HOME KEY
      If m.Msg <> 257 Then Me.Select(0, 0)
      ' 257 is WM_KEYUP, so the caret moves only on other messages, but the key is consumed either
      ' way. Each branch is skipped when LParam equals its listed value, and the message then
      ' falls through to the later tests.
      Return True
    ElseIf m.WParam.Equals(New System.IntPtr(Keys.Right)) And m.LParam.ToString <> 2621441 Then
      'Right Arrow KEY
      If Me.SelectionStart < Me.Text.Length And Me.SelectionLength < Me.Text.Length Then
        ' Moves the caret one place right and collapses any selection. At the end, or with all
        ' text selected, the base gets the key, which lets KeyDown change focus.
        If m.Msg <> 257 Then Me.Select(Me.SelectionStart + 1, 0)
        Return True
      Else
        Return MyBase.ProcessKeyMessage(m)
      End If
    ElseIf m.WParam.Equals(New System.IntPtr(Keys.Left)) And m.LParam.ToString <> 393217 Then
      'Left Arrow KEY
      If Me.SelectionStart > 0 And Me.SelectionLength < Me.Text.Length Then
        ' Mirrors the Right branch. At position 0, or with all text selected, the key goes to the
        ' base so KeyDown can move focus backward.
        If m.Msg <> 257 Then Me.Select(Me.SelectionStart - 1, 0)
        Return True
      Else
        Return MyBase.ProcessKeyMessage(m)
      End If
    ElseIf m.WParam.Equals(New System.IntPtr(Keys.End)) And m.LParam.ToString <> 262145 Then
      'End KEY
      If m.Msg <> 257 Then Me.Select(Me.Text.Length, 0)
      ' Home and End reach the base only when LParam matches the excluded value.
      Return True
    Else
      Return MyBase.ProcessKeyMessage(m)
    End If
  End Function

End Class
