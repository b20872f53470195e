' Owner-drawn Windows Forms controls and helpers for the Logistic UI: a splitter that paints
' itself, a status-bar panel that shows lock-key state, an extended text box, and toolbar buttons
' with a typed collection. SplitterEx and ToolbarButtonEx paint everything themselves and repaint
' whenever their size changes, because their layout is derived from Width and Height. TextBoxEx
' keeps a saved back color and fore color so that focus highlighting, locking and error marking
' can each be undone without losing the others. StatusBarPanelEx updates its text from the
' keyboard state each time the application goes idle. ButtonCollection only accepts
' ToolbarButtonEx items and reports additions and removals through events.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Resources
Imports System.Threading
Imports System.Runtime.InteropServices

''' <summary>
''' Splitter whose background is a gradient with a grip image in the middle, rebuilt as a new bitmap
''' on every resize.
''' </summary>
Public Class SplitterEx

    ' The background made by DrawSplitter, let go when the next one replaces it.
    Private _Pozadina As Bitmap

    ''' <summary>
    ''' Only runs the designer setup, so there is no background until the first Resize event calls
    ''' DrawSplitter.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' Loads a PNG embedded in this assembly under the "Logistic.Controls." resource prefix. When
    ''' called from DrawSplitter, a failed load is caught there and shown in a message box.
    ''' </summary>
    Private Function ExtractBitmap(ByVal bitmapName As String) As Bitmap
        Dim executingAssembly As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
        Dim Stream As System.IO.Stream = executingAssembly.GetManifestResourceStream("Logistic.Controls." & bitmapName)
        ExtractBitmap = New Bitmap(Stream)
        Stream.Close()
    End Function

    ''' <summary>
    ''' Paints the whole background into a bitmap the size of the control and sets it as
    ''' BackgroundImage. A zero width or height is skipped, because a Bitmap cannot have a zero
    ''' dimension.
    ''' </summary>
    Private Sub DrawSplitter()
        Try
            If Height > 0 And Width > 0 Then
                Dim AdjustX As Integer = 0
                Dim AdjustY As Integer = 0

                Dim BigAdjustX As Integer = 0
                Dim BigAdjustY As Integer = 0

                Dim tbmp As New Bitmap(Width, Height)
                Dim g As Graphics = Graphics.FromImage(tbmp)
                Dim Grip As Bitmap
                ' With Top or Bottom docking the grip is centred horizontally at y = 0 and the
                ' gradient runs downward. With any other docking the grip is centred on both axes
                ' and the gradient runs across. For example, a width of 200 and a grip 40 wide
                ' give AdjustX = 100 - 20 = 80.
                If Me.Dock = DockStyle.Top Or Me.Dock = DockStyle.Bottom Then
                    Grip = ExtractBitmap("Grid.png")
                    ' The division gives a Double that VB rounds to an Integer using banker's
                    ' rounding, so 100.5 - 20 = 80.5 becomes 80.
                    AdjustX = (Me.Width / 2) - (Grip.Width / 2)
                    BigAdjustY = Me.Height
                Else
                    Grip = ExtractBitmap("longGrid.png")
                    AdjustY = (Me.Height / 2) - (Grip.Height / 2)
                    AdjustX = (Me.Width / 2) - (Grip.Width / 2)
                    ' Stops a grip wider than the splitter from being drawn at a negative x. The
                    ' horizontal branch has no such clamp.
                    If AdjustX < 0 Then AdjustX = 0
                    BigAdjustX = Me.Width
                End If

                ' The end point (BigAdjustX, BigAdjustY) is either (0, Height) or (Width, 0), and
                ' that is what sets the gradient's direction.
                Using Gradijent As New Drawing2D.LinearGradientBrush(New Point(0, 0), New Point(BigAdjustX, BigAdjustY), Color.FromArgb(220, 235, 255), Color.FromArgb(136, 175, 228))
                    g.FillRectangle(Gradijent, New Rectangle(0, 0, Width, Height))
                End Using

                g.DrawImage(Grip, New Rectangle(AdjustX, AdjustY, Grip.Width, Grip.Height))
                Grip.Dispose()
                g.Dispose()
                BackgroundImage = tbmp
                ' The old bitmap is disposed only after BackgroundImage points at the new one, so
                ' the control never paints from a disposed image.
                If _Pozadina IsNot Nothing Then _Pozadina.Dispose()
                _Pozadina = tbmp
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub SplitterEx_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        DrawSplitter()
    End Sub
End Class

''' <summary>
''' Adds nothing to StatusBar beyond a public constructor.
''' </summary>
Public Class StatusBarEx
    Inherits StatusBar
    Public Sub New()
        MyBase.New()
    End Sub
End Class

''' <summary>
''' Status-bar panel that can act as a CapsLock, Insert or NumLock indicator, depending on TipPolja.
''' </summary>
Public Class StatusBarPanelEx
    Inherits StatusBarPanel

    ''' <summary>
    ''' Win32 GetKeyState: the low bit is the toggle state and the sign bit means the key is held
    ''' down.
    ''' </summary>
    <DllImport("user32.dll", CharSet:=CharSet.Auto)> Public Shared Function GetKeyState(ByVal keyCode As Integer) As Short
    End Function

    ''' <summary>
    ''' Decides which key the panel shows. NISTA, and any value not handled in OnIdle, leaves the
    ''' text as it is.
    ''' </summary>
    Private _TipPolja As TipDugmeta
    Public Property TipPolja() As TipDugmeta
        Get
            Return _TipPolja
        End Get
        Set(ByVal Value As TipDugmeta)
            _TipPolja = Value
        End Set
    End Property

    ''' <summary>
    ''' Subscribes to the application-wide Idle event, so the indicator refreshes whenever the
    ''' message queue empties rather than on key events.
    ''' </summary>
    Public Sub New()
        AddHandler Application.Idle, AddressOf OnIdle
    End Sub

    Public Sub OnIdle(ByVal sender As Object, ByVal e As EventArgs)
        Dim onOff As Boolean
        Select Case _TipPolja
            Case TipDugmeta.NISTA
                Exit Sub
            Case TipDugmeta.CAPSLOCK
                ' Any nonzero key state counts as on, so this is true while the key is toggled on
                ' and also while it is held down.
                onOff = GetKeyState(Keys.CapsLock) <> 0
                ' The Boolean IIf result is an Object, which is converted to the Text string.
                Text = IIf(onOff, "CAP", "")
            Case TipDugmeta.INSERT
                onOff = GetKeyState(Keys.Insert) <> 0
                Text = IIf(onOff, "INS", "OVR")
            Case TipDugmeta.NUMLOCK
                onOff = GetKeyState(Keys.NumLock) <> 0
                Text = IIf(onOff, "NUM", "")
            Case Else
                Exit Sub
        End Select

    End Sub

End Class

Public Class TextBoxEx
    Inherits TextBox

    ''' <summary>
    ''' Focus highlight color. It defaults to the starting back color, so turning on UseFocusColor
    ''' without setting it shows no change.
    ''' </summary>
    Private _FocusColor As Color = MyBase.BackColor
    Private _UseFocusColor As Boolean = False
    ''' <summary>
    ''' Back color to restore when focus highlighting or locking ends. It is kept in step by the
    ''' BackColor override and by OnEnter.
    ''' </summary>
    Private _tempBackColor As Color = MyBase.BackColor
    ''' <summary>
    ''' Fore color to restore when Greska is cleared.
    ''' </summary>
    Private _tempForeColor As Color = ForeColor
    Private _selectOnEnter As Boolean = False
    Private _NumberOnly As Boolean = False
    Private _BrojDecimala As Integer = 0
    ''' <summary>
    ''' A clone of the current culture's number format, so that setting NumberDecimalDigits through
    ''' BrojDecimala changes only this copy, which OnLeave uses for formatting.
    ''' </summary>
    Private _LocalFormat As Globalization.NumberFormatInfo = CType(System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.Clone, Globalization.NumberFormatInfo)
    Private _AcceptsEnter As Boolean
    Private _Blokirano As Boolean
    Private _BojaBlokirano As Color
    Private _TotalnoBlokirano As Boolean
    Private _Greska As Boolean
    Private _BojaGreska As Color = Color.Red

#Region " Properties "
    Public Property FocusColor() As Color
        Get
            Return _FocusColor
        End Get
        Set(ByVal Value As Color)
            _FocusColor = Value
        End Set
    End Property
    Public Property UseFocusColor() As Boolean
        Get
            Return _UseFocusColor
        End Get
        Set(ByVal Value As Boolean)
            _UseFocusColor = Value
        End Set
    End Property
    Public Property SelectOnEnter() As Boolean
        Get
            Return _selectOnEnter
        End Get
        Set(ByVal Value As Boolean)
            _selectOnEnter = Value
        End Set
    End Property
    Public Property NumberOnly() As Boolean
        Get
            Return _NumberOnly
        End Get
        Set(ByVal Value As Boolean)
            _NumberOnly = Value
        End Set
    End Property
    Public Property BrojDecimala() As Integer
        Get
            Return _BrojDecimala
        End Get
        Set(ByVal Value As Integer)
            _BrojDecimala = Value
            '** formater sa xxx decimala
            _LocalFormat.NumberDecimalDigits = Value
        End Set
    End Property
    Public Property AcceptsEnter() As Boolean
        Get
            Return _AcceptsEnter
        End Get
        Set(ByVal Value As Boolean)
            _AcceptsEnter = Value
        End Set
    End Property
    ''' <summary>
    ''' Locks the box: it shows BojaBlokirano, becomes read-only and leaves the tab order. Unlocking
    ''' reverses these steps in the opposite order.
    ''' </summary>
    Public Property Blokirano() As Boolean
        Get
            Return _Blokirano
        End Get
        Set(ByVal Value As Boolean)
            _Blokirano = Value
            If _Blokirano Then
                ' While focused with the focus color on, MyBase.BackColor is the highlight and
                ' OnEnter has already saved the real color, so it must not be overwritten here.
                If Not Focused Then
                    _tempBackColor = MyBase.BackColor
                End If
                MyBase.BackColor = _BojaBlokirano
                [ReadOnly] = True
                TabStop = False
            Else
                MyBase.BackColor = _tempBackColor
                ' A total lock keeps the box read-only even after the ordinary lock is released.
                If Not _TotalnoBlokirano Then [ReadOnly] = False
                TabStop = True
                ' When unlocked while focused, the focus highlight is applied again, because
                ' OnEnter skipped it while the box was locked.
                If _UseFocusColor And Focused Then
                    _tempBackColor = MyBase.BackColor
                    MyBase.BackColor = _FocusColor
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Setting True forces ReadOnly. Setting False does not clear ReadOnly by itself; only a later
    ''' Blokirano = False does.
    ''' </summary>
    Public Property TotalnoBlokirano() As Boolean
        Get
            Return _TotalnoBlokirano
        End Get
        Set(ByVal Value As Boolean)
            _TotalnoBlokirano = Value
            If _TotalnoBlokirano Then [ReadOnly] = True
        End Set
    End Property
    Public Property Greska() As Boolean
        Get
            Return _Greska
        End Get
        Set(ByVal Value As Boolean)
            _Greska = Value
            If _Greska Then
                ' Saving only when the color is not already the error color means that setting
                ' Greska = True twice does not record the error color as the one to restore.
                If Not ForeColor.Equals(_BojaGreska) Then
                    _tempForeColor = ForeColor
                    ForeColor = _BojaGreska
                End If
            Else
                ForeColor = _tempForeColor
            End If
        End Set
    End Property
    Public Property BojaGreska() As Color
        Get
            Return _BojaGreska
        End Get
        Set(ByVal Value As Color)
            _BojaGreska = Value
        End Set
    End Property

    ' kada se podesi BackColor
    Public Overrides Property BackColor() As System.Drawing.Color
        Get
            Return MyBase.BackColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            MyBase.BackColor = Value
            _tempBackColor = Value
        End Set
    End Property

    Public Property BojaBlokirano() As Color
        Get
            Return _BojaBlokirano
        End Get
        Set(ByVal Value As Color)
            _BojaBlokirano = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' 258 is WM_CHAR. Returning True marks the character as processed, so it is neither inserted
    ''' nor passed to KeyPress. Key-down and key-up messages for the same keys always go through to
    ''' the base class.
    ''' </summary>
    Protected Overrides Function ProcessKeyEventArgs(ByRef m As System.Windows.Forms.Message) As Boolean
        If m.WParam.Equals(New IntPtr(13)) Then
            ' An Enter character is swallowed only in a single-line box. TextBoxEx_KeyDown handles
            ' Enter in that case by moving focus.
            If Not Multiline And m.Msg = 258 Then
                Return True
            Else
                Return MyBase.ProcessKeyEventArgs(m)
            End If
        ElseIf m.WParam.Equals(New IntPtr(27)) Then
            ' The Escape character is always swallowed, whatever the mode.
            If m.Msg = 258 Then
                Return True
            Else
                Return MyBase.ProcessKeyEventArgs(m)
            End If
        ElseIf Not _NumberOnly Then
            Return MyBase.ProcessKeyEventArgs(m)
        Else
            Try
                'Test for Decimal Places
                Dim culture As System.Globalization.CultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture()
                ' The WM_CHAR check matters because in key-down messages 46 is the Delete key, not
                ' a period. A typed period is swapped for the first character of the culture's
                ' decimal separator, so under a comma culture it arrives at OnKeyPress as 44.
                If m.WParam.Equals(New IntPtr(46)) And m.Msg = 258 Then
                    Dim separator As Char() = culture.NumberFormat.NumberDecimalSeparator.ToCharArray()
                    m.WParam = New IntPtr(Asc(separator(0)))
                End If

                Return MyBase.ProcessKeyEventArgs(m)
            Catch ex As Exception
                Return MyBase.ProcessKeyEventArgs(m)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Saves the back color before painting the highlight so that OnLeave can restore it. A locked
    ''' box gets no highlight.
    ''' </summary>
    Protected Overrides Sub OnEnter(ByVal e As System.EventArgs)
        MyBase.OnEnter(e)

        If Not DesignMode Then
            If _UseFocusColor And Not _Blokirano Then
                _tempBackColor = MyBase.BackColor
                MyBase.BackColor = _FocusColor
            End If
            If _selectOnEnter Then
                SelectAll()
            End If
        End If
    End Sub

    Protected Overrides Sub OnLeave(ByVal e As System.EventArgs)
        MyBase.OnLeave(e)
        If Not DesignMode Then
            If _UseFocusColor And Not _Blokirano Then MyBase.BackColor = _tempBackColor
        End If
        ' Reformats a number as the box loses focus, using the current culture to parse it and
        ' _LocalFormat to write it. Blank or non-numeric text, NumberOnly off, or BrojDecimala = 0
        ' leave the text as it is.
        If _BrojDecimala > 0 And _NumberOnly And Me.Text.Trim <> "" And IsNumeric(Me.Text) Then Me.Text = CDbl(Me.Text).ToString("n", _LocalFormat)
    End Sub

    ''' <summary>
    ''' Filters typed characters when NumberOnly is on. Rejected characters are marked Handled, and
    ''' the base handler still runs so KeyPress subscribers see the result.
    ''' </summary>
    Protected Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)

        Dim a As Integer
        If _NumberOnly Then
            a = Asc(e.KeyChar)
            Select Case a
                ' Digits, Backspace (8), and the control codes for Ctrl+C (3), Ctrl+V (22) and
                ' Ctrl+X (24) are accepted as they are.
                Case 48 To 57, 8, 3, 22, 24
                    'prihvatljivo (Ctrl+C, Ctrl+V i Ctrl+X takodje)
                Case 13
                    'enter, ovo bi trebalo da foru napradi u slucaju da je uglavljen parent control
                    'prihvatljivo
                Case 45
                    ' A minus sign is rejected once the text already contains one. Its position in
                    ' the text is not checked.
                    If InStr(Text, "-") <> 0 Then
                        ' ponistavanje
                        a = 0
                    End If
                ' A decimal separator is accepted only once, only after at least one character,
                ' and only when decimals are allowed. For example, "12" plus "." with BrojDecimala
                ' = 2 is accepted, while an empty box rejects it.
                Case 46, 44
                    '** u slucaju da se unese tacka ili zarez, to je prihvatljivo
                    '** samo ukoliko je broj decimala > 0 i samo ukoliko vec nije uneta
                    If InStr(Text, ".") <> 0 Or InStr(Text, ",") <> 0 Or Text.Trim = "" Or _BrojDecimala = 0 Then
                        '** ponistavanje
                        a = 0
                    End If
                Case Else
                    a = 0
            End Select
            ' a = 0 is the rejection marker set by the cases above.
            If a = 0 Then
                'Something is wrong, do nothing (empty the event
                e.Handled = True
            Else
                e.Handled = False
            End If
        End If
        MyBase.OnKeyPress(e)
    End Sub
    ''' <summary>
    ''' Arrow keys and Enter move focus between sibling controls. Because only tab stops are visited
    ''' and a locked box has TabStop = False, locked boxes are skipped.
    ''' </summary>
    Private Sub TextBoxEx_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Select Case e.KeyCode
            Case Keys.Left
                '** ako je na pocetku teksta, pusti na prethodni
                If SelectionLength = Text.Length Or SelectionStart = 0 Then
                    Parent.SelectNextControl(Me, False, True, True, True)
                End If
            Case Keys.Right
                '** ako je na kraju, pusti na sledeci
                '** ovo je zadnja kontrola, ne zna se da li se pomera
                If SelectionLength = Text.Length Or SelectionStart = Text.Length Then
                    Parent.SelectNextControl(Me, True, True, True, True)
                End If
            Case Keys.Enter
                ' AcceptsEnter keeps focus in the box. A multiline box also keeps Enter.
                If _AcceptsEnter Then Exit Sub
                If Not Multiline Then
                    Parent.SelectNextControl(Me, True, True, True, True)
                End If
        End Select
    End Sub
End Class

''' <summary>
''' Typed list of toolbar buttons on top of CollectionBase. Every change goes through the inner
''' List, which calls the validation and notification hooks below.
''' </summary>
Public Class ButtonCollection
    Inherits CollectionBase

    Public Event ItemAdded(ByVal sender As Object)
    Public Event ItemRemoved(ByVal sender As Object)

    Default Public Property Item(ByVal index As Integer) As ToolbarButtonEx
        Get
            ' Reads and writes go through List, so a write passes through OnValidate and OnSet.
            Return CType(Me.List.Item(index), ToolbarButtonEx)
        End Get
        Set(ByVal value As ToolbarButtonEx)
            Me.List.Item(index) = value
        End Set
    End Property


    Public Function Add(ByVal value As ToolbarButtonEx) As Integer
        Return (Me.List.Add(value))
    End Function

    Public Function IndexOf(ByVal value As ToolbarButtonEx) As Integer
        Return (Me.List.IndexOf(value))
    End Function

    Public Sub Insert(ByVal index As Integer, ByVal value As ToolbarButtonEx)
        Me.List.Insert(index, value)
    End Sub

    Public Sub Remove(ByVal value As ToolbarButtonEx)
        Me.List.Remove(value)
    End Sub

    Public Function Contains(ByVal value As ToolbarButtonEx) As Boolean
        Return (Me.List.Contains(value))
    End Function

    Protected Overrides Sub OnInsert(ByVal index As Integer, ByVal value As Object)
        ' The check is for the exact type, so a class derived from ToolbarButtonEx is rejected
        ' too. A Nothing value fails on the GetType call instead.
        If value.GetType() IsNot GetType(ToolbarButtonEx) Then
            Throw (New ArgumentException("value must be of type ToolbarButtonEx.", "value"))
        End If
        ' CollectionBase calls OnInsert before the item is stored, so ItemAdded handlers still see
        ' the list without the new button.
        RaiseEvent ItemAdded(value)
    End Sub

    Protected Overrides Sub OnRemove(ByVal index As Integer, ByVal value As Object)
        ' Use this when you need to modify values or perform some other
        ' task when removing an item.
        If value.GetType() IsNot GetType(ToolbarButtonEx) Then
            Throw (New ArgumentException("value must be of type ToolbarButtonEx.", "value"))
        End If
        ' Raised before the item is taken out of the list.
        RaiseEvent ItemRemoved(value)
    End Sub

    ''' <summary>
    ''' Replacing an item through the indexer raises neither ItemAdded nor ItemRemoved.
    ''' </summary>
    Protected Overrides Sub OnSet(ByVal index As Integer, ByVal oldValue As Object, ByVal newValue As Object)
        ' Use this when you need to modify values or perform some other
        ' task when setting an item.
        If newValue.GetType() IsNot GetType(ToolbarButtonEx) Then
            Throw (New ArgumentException("value must be of type ToolbarButtonEx.", "value"))
        End If
    End Sub

    Protected Overrides Sub OnValidate(ByVal value As Object)
        If value.GetType() IsNot GetType(ToolbarButtonEx) Then
            Throw (New ArgumentException("value must be of type ToolbarButtonEx."))
        End If
    End Sub

End Class

''' <summary>
''' Owner-drawn toolbar button. All painting happens in OnPaintBackground, and the mouse handlers
''' only change state flags and request a repaint.
''' </summary>
Public Class ToolbarButtonEx
    Inherits Control
    ' Default Property Values 
    Private _Style As ButtonStyle
    ''' <summary>
    ''' Only reachable through DefaulSize, which is hidden from the property grid.
    ''' </summary>
    Private _DefaultSize As Size

    Private _Icon As Icon
    Private _Image As Image
    ''' <summary>
    ''' Size used both to rescale Icon and to place and scale Image when it is drawn.
    ''' </summary>
    Private _IconSize As Size = New Size(32, 32)
    Private _BackColor2 As Color
    Private _HoverColor As Color
    Private _ForeColor2 As Color
    ''' <summary>
    ''' True between MouseEnter and MouseLeave; it selects the hover fill and ForeColor2.
    ''' </summary>
    Private _MouseOver As Boolean = False
    Private _BorderStyle As BorderStyle
    Private _borderColor As Color
    Private _ClickColor As Color
    ''' <summary>
    ''' Set on mouse down and flipped by the Click handler. While it is true, text and image shift
    ''' by one pixel and the fill uses ClickColor.
    ''' </summary>
    Private _buttonClicked As Boolean
    Private _Pushed As Boolean
    ''' <summary>
    ''' Used only by GetPath, to inset the rounded outline when BorderStyle is FixedSingle.
    ''' </summary>
    Private _borderWidth As Integer = 1

    <Browsable(False)> Public Property DefaulSize As Size
        Get
            Return Me._DefaultSize
        End Get
        Set(value As Size)
            Me._DefaultSize = value
        End Set
    End Property

    <Category("Appearance")> <Description("The icon for the button.")> Public Property Icon() As Icon
        Get
            Return _Icon
        End Get
        Set(ByVal value As Icon)
            Try
                ' Rebuilt at _IconSize. If the constructor throws (for example for Nothing), the
                ' old icon is kept.
                _Icon = New Icon(value, _IconSize)
            Catch
            End Try
            Invalidate()
        End Set
    End Property

    <Category("Appearance")> <Description("The icon for the button.")> Public Property Image() As Image
        Get
            Return _Image
        End Get
        Set(ByVal value As Image)
            Try
                ' Stores a new Bitmap built from the value. If that fails, the previous image
                ' stays.
                _Image = New Bitmap(value)
            Catch
            End Try
            Invalidate()
        End Set
    End Property

    <Category("Appearance")> <Description("The color of the end point of gradient.")> Public Property BackColor2() As Color
        Get
            Return _BackColor2
        End Get
        Set(ByVal value As Color)
            _BackColor2 = value
            Invalidate()
        End Set
    End Property

    <Category("Appearance")> <Description("The color when mouse pointer is over.")> Public Property HoverColor() As Color
        Get
            Return _HoverColor
        End Get
        Set(ByVal value As Color)
            _HoverColor = value
            Invalidate()
        End Set
    End Property

    <Category("Appearance")> <Description("The color of border when mouse pointer is over.")> Public Property BorderColor() As Color
        Get
            Return _borderColor
        End Get
        Set(ByVal value As Color)
            _borderColor = value
            Invalidate()
        End Set
    End Property

    <Category("Appearance")> <Description("The color of button when it's clicked.")> Public Property ClickColor() As Color
        Get
            Return _ClickColor
        End Get
        Set(ByVal value As Color)
            _ClickColor = value
            Invalidate()
        End Set
    End Property


    <Category("Appearance")> <Description("The color of text when mous is over.")> Public Property ForeColor2() As Color
        Get
            Return _ForeColor2
        End Get
        Set(ByVal value As Color)
            _ForeColor2 = value
            Invalidate()
        End Set
    End Property

    <Category("Appearance")> <Description("The size of the icon.")> Public Property IconSize() As Size
        Get
            Return _IconSize
        End Get
        Set(ByVal value As Size)
            _IconSize = value
            Try
                ' Rescales the stored icon to the new size. With no icon set the exception is
                ' swallowed and only the size changes.
                _Icon = New Icon(_Icon, _IconSize)
            Catch
            End Try
            Invalidate()
        End Set
    End Property

    <Category("Appearance")> <DefaultValue(GetType(BorderStyle), "None")> <Description("The border style used to paint the control.")> Public Property BorderStyle() As BorderStyle
        Get
            Return _BorderStyle
        End Get
        Set(ByVal value As BorderStyle)
            _BorderStyle = value
            ' At run time no repaint is requested, so a new border style appears on the next
            ' paint.
            If DesignMode Then
                Me.Invalidate()
            End If
        End Set
    End Property

    <Category("Behavior")> <DefaultValue(GetType(BorderStyle), "False")> <Description("Indicate that button is in pushed state.")> Public Property Pushed() As Boolean
        Get
            Return _Pushed
        End Get
        Set(ByVal value As Boolean)
            ' Also flipped by every click in OnClick. Only the Toggle style paints differently
            ' when it is set.
            _Pushed = value
            Invalidate()
        End Set
    End Property

    Public Overrides Property Text() As String
        Get
            Return MyBase.Text
        End Get
        Set(ByVal value As String)
            MyBase.Text = value
            Invalidate()
        End Set
    End Property

    Public Overrides Property Font() As Font
        Get
            Return MyBase.Font
        End Get
        Set(ByVal value As Font)
            MyBase.Font = value
            Invalidate()
        End Set
    End Property

    <Category("Behavior")> <DefaultValue(0)> <Description("Style of the button.")> Public Property Style() As ButtonStyle
        Get
            Return _Style
        End Get
        Set(ByVal value As ButtonStyle)
            _Style = value
            Invalidate()
        End Set
    End Property

    Public Sub New()
        ' Double buffering avoids flicker from the full repaint each time the state changes.
        SetDefaultControlStyles()

        Cursor = Cursors.Hand
        ' Keeps toolbar buttons out of the keyboard tab order.
        TabStop = False
    End Sub

    Private Sub SetDefaultControlStyles()

        SetStyle(ControlStyles.DoubleBuffer, True)
        SetStyle(ControlStyles.SupportsTransparentBackColor, True)

    End Sub

    ''' <summary>
    ''' Draws the whole button here: a vertical gradient from BackColor to BackColor2, then a state
    ''' fill and rounded border depending on Style, then text and image on top.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
        MyBase.OnPaintBackground(e)

        Dim ClientArea As Rectangle = ClientRectangle
        Dim parentBrush As LinearGradientBrush = GetParentGradientBrush()
        Dim g As Graphics = e.Graphics
        Select Case Style
            Case ButtonStyle.Separator
                Dim pen As Pen = New Pen(Color.SlateBlue, 1)
                ' For example, a width of 9 gives middle = 4, so the two lines fall at x = 3 and x
                ' = 4, inset 5 pixels from top and bottom.
                Dim middle As Integer = DoubleToInt(Me.Width / 2)

                e.Graphics.FillRectangle(parentBrush, ClientRectangle)

                ' The divider lines are drawn only when the parent's exact type is ToolBarEx,
                ' using its two line colors. Any other parent gets only the gradient.
                If Parent.[GetType]().Equals(GetType(ToolBarEx)) Then
                    pen.Color = DirectCast(Parent, ToolBarEx).LineColor
                    e.Graphics.DrawLine(pen, middle - 1, 5, middle - 1, Height - 5)

                    pen.Color = DirectCast(Parent, ToolBarEx).LineColor2
                    e.Graphics.DrawLine(pen, middle, 5, middle, Height - 5)
                End If
                pen.Dispose()
                ' Returns early, so a separator never draws text or an image.
                Exit Sub
            Case ButtonStyle.Standard
                If _MouseOver Then
                    Dim path As GraphicsPath = GetPath()
                    Dim c As Color
                    ' While the mouse button is held, the click color replaces the hover color.
                    If _buttonClicked Then
                        c = _ClickColor
                    Else
                        c = _HoverColor
                    End If

                    e.Graphics.FillRectangle(parentBrush, ClientRectangle)
                    g.FillPath(New SolidBrush(c), path)

                    e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
                    e.Graphics.DrawPath(New Pen(_borderColor, 1), path)
                Else
                    e.Graphics.FillRectangle(parentBrush, ClientRectangle)
                End If
                Exit Select
            Case ButtonStyle.Toggle
                ' A pushed toggle always shows the click fill, whether or not the mouse is over
                ' it.
                If Pushed Then
                    Dim c As Color = _ClickColor
                    Dim path As GraphicsPath = GetPath()

                    e.Graphics.FillRectangle(parentBrush, ClientRectangle)
                    g.FillPath(New SolidBrush(c), path)

                    e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
                    e.Graphics.DrawPath(New Pen(_borderColor, 1), path)
                Else
                    If _MouseOver Then
                        Dim path As GraphicsPath = GetPath()
                        Dim c As Color
                        If _buttonClicked Then
                            c = _ClickColor
                        Else
                            c = _HoverColor
                        End If

                        e.Graphics.FillRectangle(parentBrush, ClientRectangle)
                        g.FillPath(New SolidBrush(c), path)

                        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
                        e.Graphics.DrawPath(New Pen(_borderColor, 1), path)
                    Else
                        e.Graphics.FillRectangle(parentBrush, ClientRectangle)
                    End If
                End If
                Exit Select
        End Select
        parentBrush.Dispose()
        DrawText(g)
        DrawIcon(g)


        parentBrush.Dispose()
    End Sub

    ''' <summary>
    ''' Outline used for the fill and border: a plain rectangle for Fixed3D, otherwise a rectangle
    ''' with corners of radius 4. Any error falls back to the plain client rectangle.
    ''' </summary>
    Protected Function GetPath() As GraphicsPath
        Dim path As GraphicsPath = New GraphicsPath()
        If _BorderStyle = BorderStyle.Fixed3D Then
            path.AddRectangle(ClientRectangle)
        Else
            Try

                Dim roundSize As Int32 = 4

                Dim rect As Rectangle = ClientRectangle
                Dim pad As Int32 = 0
                Select Case _BorderStyle
                    Case BorderStyle.FixedSingle
                        ' With a border width of 3, DoubleToInt(1.5) gives pad = 1, which moves
                        ' the outline one pixel inward on every side.
                        If _borderWidth > 1 Then pad = DoubleToInt(_borderWidth / 2)
                    Case BorderStyle.Fixed3D
                    Case BorderStyle.None
                    Case Else
                End Select

                If roundSize = 0 Then
                    path.AddRectangle(Rectangle.Inflate(rect, (0 - pad), (0 - pad)))
                Else
                    Dim maxX As Int32 = rect.Width - 1 - pad
                    Dim maxY As Int32 = rect.Height - 1 - pad
                    Dim roundDiameter As Int32 = 1

                    roundDiameter = roundSize * 2
                    ' The arcs are added clockwise from the top-right corner, and the path draws
                    ' the straight edges between them. With a 40x30 control and pad 0, the 8x8 arc
                    ' boxes sit at (31,0), (31,21), (0,21) and (0,0).
                    path.AddArc(maxX - roundDiameter, pad, roundDiameter, roundDiameter, 270, 90)
                    roundDiameter = roundSize * 2
                    path.AddArc(maxX - roundDiameter, maxY - roundDiameter, roundDiameter, roundDiameter, 0, 90)
                    roundDiameter = roundSize * 2
                    path.AddArc(pad, maxY - roundDiameter, roundDiameter, roundDiameter, 90, 90)
                    roundDiameter = roundSize * 2
                    path.AddArc(pad, pad, roundDiameter, roundDiameter, 180, 90)

                    ' Closes the left edge, joining the top-left arc back to the start of the
                    ' first arc.
                    path.CloseFigure()
                End If

            Catch ex As Exception
                path.AddRectangle(ClientRectangle)
            End Try
        End If
        Return path
    End Function

    Private Function GetParentGradientBrush() As LinearGradientBrush
        ' The gradient runs vertically over the control's height.
        Return New LinearGradientBrush(New Point(0, 0), New Point(0, Height), BackColor, BackColor2)
    End Function

    Private Sub DrawText(ByVal g As Graphics)
        ' The text is placed 2 pixels above the bottom edge and centred horizontally. For example,
        ' height 60 and text height 15 give top = 43, and width 60 with text width 30 gives left =
        ' 15.
        Dim top As Integer = CInt(Me.Height - g.MeasureString(Text, Font).Height - 2)
        Dim left As Integer = CInt((Width - g.MeasureString(Text, Font).Width) / 2)

        If _buttonClicked Then
            left += 1
            top += 1
        End If

        Dim brush As SolidBrush = New SolidBrush(ForeColor)
        If _MouseOver Then
            brush.Color = _ForeColor2
        End If

        g.SmoothingMode = SmoothingMode.AntiAlias
        g.TextContrast = 10

        g.DrawString(Text, Font, brush, left, top)


        brush.Dispose()
    End Sub

    ''' <summary>
    ''' Only Image is drawn. It is scaled into an _IconSize box 4 pixels from the top and centred
    ''' horizontally, and errors are written to the console instead of stopping the paint.
    ''' </summary>
    Private Sub DrawIcon(ByVal g As Graphics)
        Try
            If _Image Is Nothing Then
                Exit Sub
            End If

            Dim top As Integer = 4
            Dim left As Integer = CInt((Me.Width - _IconSize.Width) / 2)

            If _buttonClicked Then
                left += 1
                top += 1
            End If

            g.SmoothingMode = SmoothingMode.AntiAlias
            Dim rectangle As Rectangle = New Rectangle(left, top, _IconSize.Width, _IconSize.Height)
            If Me.Enabled = False Then
                ' The disabled image is drawn at its own size rather than scaled to _IconSize.
                ControlPaint.DrawImageDisabled(g, _Image, left, top, Color.Transparent)
            Else
                g.DrawImage(_Image, rectangle)
            End If
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Rounds toward negative infinity by way of a string and Decimal: 4.5 gives 4 and -0.5 gives
    ''' -1.
    ''' </summary>
    Public Shared Function DoubleToInt(ByVal value As Double) As Int32
        Return Decimal.ToInt32(Decimal.Floor(Decimal.Parse(value.ToString())))
    End Function

    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)
        ' The outline, separator and text positions all depend on the size, so the whole control
        ' is repainted.
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseEnter(ByVal e As EventArgs)
        _MouseOver = True
        Invalidate()

        MyBase.OnMouseEnter(e)
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
        _MouseOver = False
        Invalidate()

        MyBase.OnMouseLeave(e)
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        _buttonClicked = True
        Invalidate()

        MyBase.OnMouseDown(e)
    End Sub

    Protected Overrides Sub OnClick(ByVal e As EventArgs)
        ' Every click flips Pushed, whatever the style, before Click is raised.
        _Pushed = Not _Pushed
        MyBase.OnClick(e)
    End Sub

    ''' <summary>
    ''' Runs during MyBase.OnClick. After a mouse down has set the flag to True, this resets it to
    ''' False. A Click raised without a mouse down sets it to True instead.
    ''' </summary>
    Private Sub ToolbarButtonEx_Click(sender As Object, e As EventArgs) Handles Me.Click
        _buttonClicked = Not _buttonClicked
    End Sub
End Class
