' Provides a clickable bar button that paints its own face: a vertical gradient picked from the
' selected and hover flags, a large image at the left, vertically centred text and a one-pixel top
' line. Clicks on the button, on the attached menu item or on the embedded FancyButton all go
' through the Selected setter, which raises ItemSelected and keeps the FancyButton's selected
' state in step. AllowClick gates that setter and the hover feedback. The nested designer forwards
' left clicks made at design time into the same Selected path.
Option Strict On
Option Explicit On
Imports System.ComponentModel.Design
<System.ComponentModel.Designer(GetType(OutlookbarButton.OutLookBarButtonDesigner))> _
Public Class OutlookbarButton

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

#Region " Private Declarations "
    Private _Text As String = ""
    Private _Hover As Boolean = False
    Private _Selected As Boolean
    ''' <summary>
    ''' SmallImage feeds the embedded FancyButton and LargeImage is what this control paints itself.
    ''' </summary>
    Private _smallImage, _largeImage As Bitmap
    Private _OutlookbarItem As OutlookbarItems
    Private _AllowClick As Boolean = True
    ''' <summary>
    ''' Created with the control and wired with WithEvents, so its ItemSelected is handled here even
    ''' before SmallImage configures it.
    ''' </summary>
    Private WithEvents _FancyButton As New FancyButton
    Private WithEvents _MenuItem As MenuItem
#End Region
#Region " Public methods and events "
    Public Event ButtonClick(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Event ItemSelected(ByVal sender As Object, ByVal e As System.EventArgs)
    ''' <summary>
    ''' Grows one slot per AddControl and is never shrunk; RemoveControl leaves Nothing holes in it.
    ''' </summary>
    Private _Controls() As Control

    Public Property MenuItem() As MenuItem
        Get
            Return _MenuItem
        End Get
        Set(ByVal value As MenuItem)
            _MenuItem = value
        End Set
    End Property
    Public Property AllowClick() As Boolean
        Get
            Return _AllowClick
        End Get
        Set(ByVal Value As Boolean)
            ' The cursor follows the flag so the pointer only shows a hand when a click will do
            ' something.
            _AllowClick = Value
            If Value Then
                Me.Cursor = System.Windows.Forms.Cursors.Hand 'Just to keep the mouse from flickering
            Else
                Me.Cursor = System.Windows.Forms.Cursors.Default
            End If
        End Set
    End Property
    Public Overrides Property Font() As System.Drawing.Font
        Get
            Return MyBase.Font
        End Get
        Set(ByVal Value As System.Drawing.Font)
            MyBase.Font = Value
            Me.Invalidate()
        End Set
    End Property

    <System.ComponentModel.Browsable(False)> _
    Friend Property FancyButton() As FancyButton
        Get
            Return _FancyButton
        End Get
        Set(ByVal Value As FancyButton)
            _FancyButton = Value
        End Set
    End Property
    <System.ComponentModel.Browsable(False)> _
    Public Property ItemControls() As Control()
        Get
            Return _Controls
        End Get
        Set(ByVal Value As Control())
            _Controls = Value
        End Set
    End Property

    Public Property OutlookbarItems() As OutlookbarItems
        Get
            Return _OutlookbarItem
        End Get
        Set(ByVal Value As OutlookbarItems)
            _OutlookbarItem = Value
            ' Assigning an items panel also selects this button, which raises ItemSelected if
            ' AllowClick is True.
            Selected = True
        End Set
    End Property

    Public Sub AddControl(ByVal ctrl As Control)
        Dim bDoit As Boolean = False
        'Find out if the control is already there
        If Not _Controls Is Nothing Then
            ' A duplicate reference is not added again; passing Nothing is also skipped when an
            ' earlier RemoveControl left a Nothing slot.
            If Array.IndexOf(_Controls, ctrl) = -1 Then bDoit = True
        Else
            bDoit = True
        End If
        If bDoit Then
            Dim iLen As Integer = 0
            If Not _Controls Is Nothing Then iLen = _Controls.Length
            ' ReDim gives the upper bound, so with three controls iLen is 3 and the array becomes
            ' four slots, indices 0 to 3, with the new control in the last one.
            ReDim Preserve _Controls(iLen)
            _Controls(iLen) = ctrl
        End If
    End Sub
    ' Sub to remove the control
    Public Sub RemoveControl(ByVal ctrl As Control)
        If _Controls Is Nothing Then Exit Sub
        Dim iPos As Integer = Array.IndexOf(_Controls, ctrl)
        If iPos > -1 Then
            ' The slot is cleared but the array keeps its length, so callers iterating
            ' ItemControls must expect Nothing entries.
            _Controls(iPos) = Nothing
        End If
    End Sub

    Public Property ButtonText() As String
        Get
            Return _Text
        End Get
        Set(ByVal Value As String)
            _Text = Value
            Me.Invalidate()
        End Set
    End Property

    <System.ComponentModel.Browsable(False)> _
    Public Overrides Property BackgroundImage() As System.Drawing.Image
        Get
            Return MyBase.BackgroundImage
        End Get
        Set(ByVal Value As System.Drawing.Image)
            MyBase.BackgroundImage = Value
        End Set
    End Property

    Public Property Selected() As Boolean
        Get
            Return _Selected
        End Get
        Set(ByVal Value As Boolean)
            ' When AllowClick is False the setter ignores every assignment, including setting
            ' False, so the state stays frozen.
            If _AllowClick Then
                If Value Then
                    ' The event fires before _Selected changes, so handlers still read the old
                    ' value; it fires on every True assignment, even if already selected.
                    RaiseEvent ItemSelected(Me, New System.EventArgs)
                End If
                _Selected = Value
                _FancyButton.Selected = Value
                Me.Invalidate()
            End If
        End Set
    End Property
    Public Property LargeImage() As Bitmap
        Get
            Return _largeImage
        End Get
        Set(ByVal Value As Bitmap)
            _largeImage = Value
            Me.Invalidate()
        End Set
    End Property

    Public Property SmallImage() As Bitmap
        Get
            Return _smallImage
        End Get
        Set(ByVal Value As Bitmap)
            _smallImage = Value
            ' The FancyButton takes its height from the current Height and its tooltip from the
            ' ButtonText current at this moment; later changes to either do not reach it.
            CreateFancyButton()
        End Set
    End Property
#End Region
#Region " Public property setting Methods "

    Private Sub OutlookBarButton_MouseEnter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.MouseEnter
        If _AllowClick Then
            ' Hover only lights up when clicking is allowed, but MouseLeave clears it
            ' unconditionally.
            _Hover = True
            Me.Invalidate()
        End If
    End Sub

    Private Sub OutlookBarButton_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.MouseLeave
        _Hover = False
        Me.Invalidate()
    End Sub

    Private Sub OutlookBarButton_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        If _AllowClick Then
            If e.Button = Windows.Forms.MouseButtons.Left Then
                _Hover = True
                Me.Invalidate()
            End If
        End If
    End Sub

    Private Sub OutlookBarButton_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseUp
        If _AllowClick Then
            If e.Button = Windows.Forms.MouseButtons.Left Then
                Me.Invalidate()
            End If
        End If
    End Sub

    Private Sub OutlookBarButton_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Repeats the AllowClick cursor choice because the field starts True without the setter
        ' ever running.
        If AllowClick Then
            Me.Cursor = System.Windows.Forms.Cursors.Hand 'Just to keep the mouse from flickering
        Else
            Me.Cursor = System.Windows.Forms.Cursors.Default
        End If
    End Sub

    Private Sub CreateFancyButton()
        _FancyButton.Width = 24
        _FancyButton.Height = Me.Height - 2
        _FancyButton.Image = SmallImage
        ToolTip1.SetToolTip(_FancyButton, ButtonText)
    End Sub

    Private Sub OutlookBarButton_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        Me.Invalidate()
    End Sub

    Private Sub _FancyButton_ItemSelected(ByVal sender As Object, ByVal e As System.EventArgs) Handles _FancyButton.ItemSelected
        ' A click on the embedded button selects this whole bar button through the same guarded
        ' setter.
        Selected = True
    End Sub

    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        ' All drawing happens here, not in OnPaint: background first, then image and text over it,
        ' then the top border line last so nothing covers it.
        MyBase.OnPaintBackground(e)
        DrawBackground(e.Graphics)
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        DrawImage(e.Graphics)
        DrawText(e.Graphics)
        Using Linija As New Pen(Color.FromArgb(3, 56, 148), 1)
            e.Graphics.DrawLine(Linija, 0, 0, Me.Width - 1, 0)
        End Using
    End Sub
    Private Sub DrawImage(ByVal g As Graphics)
        If Not LargeImage Is Nothing Then
            ' Drawn at 4,4 and scaled to 24 by 24 whatever its real size, which ends at x = 28,
            ' left of the text start at 36.
            g.DrawImage(LargeImage, New Rectangle(4, 4, 24, 24))
        End If
    End Sub

    Private Sub DrawBackground(ByVal g As Graphics)
        'This will hold the corect colors needed to draw the gradient
        Dim cStart As Color = New Color
        Dim cEnd As Color = New Color

        'Get Both colors needed for gradient
        If _Selected And _Hover Then
            cStart = Color.FromArgb(239, 130, 8)
            cEnd = Color.FromArgb(255, 223, 132)
        ElseIf _Selected And Not _Hover Then
            cStart = Color.FromArgb(255, 235, 156)
            cEnd = Color.FromArgb(247, 154, 25)
        ElseIf Not _Selected And _Hover Then
            cStart = Color.FromArgb(255, 255, 231)
            cEnd = Color.FromArgb(255, 195, 90)
        ElseIf Not _Selected And Not _Hover Then
            cStart = Color.FromArgb(200, 220, 250)
            cEnd = Color.FromArgb(130, 170, 225)
        End If

        'Draw the gradient
        Using Gradijent As New Drawing2D.LinearGradientBrush(New Point(0, 0), New Point(0, Me.Height), cStart, cEnd)
            g.FillRectangle(Gradijent, New RectangleF(0, 0, Me.Width, Me.Height))
        End Using
    End Sub

    Private Sub DrawText(ByVal g As Graphics)
        'Get size of the string
        Dim sz As SizeF = g.MeasureString(ButtonText, Font)
        ' Centres the text vertically: Height 32 with text height 13 gives 16 - 6.5 = 9.5, which
        ' CInt rounds to the even 10.
        Dim top As Integer = CInt(Me.Height / 2 - sz.Height / 2)
        g.DrawString(ButtonText, Font, Brushes.Black, 36, top)
    End Sub

#End Region

#Region " Private events "

    Private Sub OutlookBarButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Click
        ' ButtonClick is raised regardless of AllowClick; only the selection that follows is
        ' gated.
        RaiseEvent ButtonClick(Me, New System.EventArgs)
        Selected = True
    End Sub


    Private Sub _MenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles _MenuItem.Click
        Me.Selected = True
    End Sub
#End Region
    'This class is completely unimportant for the actual control
    'The only purpose is to make sure the control always has the
    'correct appearance under Design time.
    Friend Class OutLookBarButtonDesigner
        Inherits Windows.Forms.Design.ControlDesigner
        Protected Overrides Sub WndProc(ByRef msg As System.Windows.Forms.Message)
            Dim selectionService As ISelectionService
            selectionService = CType(GetService(GetType(ISelectionService)), ISelectionService)

            ' Both a single press and a double click of the left button count, so any left click
            ' on the button in the designer selects it before the normal designer handling runs.
            If msg.Msg = WM_LBUTTONDOWN Or msg.Msg = WM_LBUTTONDBLCLK Then
                ' The check uses the exact type, so a class derived from OutlookbarButton is not
                ' matched.
                If selectionService.PrimarySelection.GetType Is GetType(OutlookbarButton) Then
                    Dim buttonItem As OutlookbarButton = CType(selectionService.PrimarySelection, OutlookbarButton)
                    buttonItem.Selected = True
                End If

            End If
            MyBase.WndProc(msg)
        End Sub
        ''' <summary>
        ''' Standard Win32 message ids for a left button press and a left double click.
        ''' </summary>
        Private Const WM_LBUTTONDOWN As Integer = &H201
        Private Const WM_LBUTTONDBLCLK As Integer = &H203

    End Class
End Class
