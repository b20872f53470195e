' Implements a side navigation bar. Buttons are docked at the bottom, a title strip on top shows
' the selected button's text, and a bottom toolbar holds compact versions of buttons hidden by
' dragging the splitter. A selection starts in a button's ItemSelected event and goes to
' ItemSelectedHandler, which clears every button's Selected flag, repaints the title, shows that
' button's items panel and raises this control's own ItemSelected event. The methods share
' _CurrentButton and _CurrentText and rescan Me.Controls on each call, so the order of that
' collection decides which button counts as first or last. Initialise runs on Load to wire
' handlers and build the toolbar and menu.
Option Strict On
Option Explicit On 

Public Class OutlookBarItemSelectedEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Set once by the constructor and exposed read-only, so handlers cannot swap the reported
    ''' button.
    ''' </summary>
    Private _Item As OutlookbarButton

    Public ReadOnly Property Item() As OutlookbarButton
        Get
            Return _Item
        End Get
    End Property

    ''' <summary>
    ''' Despite its name, the parameter is the selected button itself, stored as given.
    ''' </summary>
    Public Sub New(ByVal indx As OutlookbarButton)
        _Item = indx
    End Sub
End Class

''' <summary>
''' Class <c>OutlookBar</c> implements the Outlook Bar user control.
''' </summary>
<System.ComponentModel.Designer("System.Windows.Forms.Design.ParentControlDesigner,System.Design", GetType(System.ComponentModel.Design.IDesigner))> _
Public Class OutlookBar

    ' Member variables
    Private _CurrentText As String
    ''' <summary>
    ''' The default matches Gradient2 in PaintTopBar, so the border blends with the bottom of the
    ''' title strip.
    ''' </summary>
    Private _FrameColor As Color = Color.FromArgb(130, 170, 225)
    ''' <summary>
    ''' Set by LoadDefaultItems or ItemSelectedHandler; LoadItems dereferences it without a check,
    ''' so it must be assigned before LoadItems runs.
    ''' </summary>
    Private _CurrentButton As OutlookbarButton
    Private _LoadingControls As Boolean

    Public Delegate Sub myItemSelected(ByVal sender As Object, ByVal e As OutlookBarItemSelectedEventArgs)
    ''' <summary>
    ''' Raised once per selection from ItemSelectedHandler, with this control as sender.
    ''' </summary>
    Public Event ItemSelected As myItemSelected

    Public Sub New()
        MyBase.New()

        ' PrepMenu runs again from Initialise once the designer-created buttons exist.
        PrepMenu()

        'This call is required by the Windows.Forms Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        LoadDefaultItems()
    End Sub

#Region "Properties"

    ''' <summary>
    ''' Property <c>FrameColor</c> gets or sets the color for the border of the control.
    ''' </summary>
    <System.ComponentModel.Category("Appearance")> _
    <System.ComponentModel.Description("The color for frame of the control.")> _
    Public Property FrameColor() As Color
        Get
            Return _FrameColor
        End Get
        Set(ByVal Value As Color)
            _FrameColor = Value
        End Set
    End Property

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' The method <c>PaintTopBar</c> paints the top bar with the title of the button seleted.
    ''' </summary>
    ''' <param name="text">The text is the title of the selected button.</param>
    Private Sub PaintTopBar(ByVal text As String)
        ' The brush runs vertically from this light shade at the top to Gradient2 at the panel's
        ' bottom edge.
        Dim Gradient1 As Color = Color.FromArgb(200, 220, 250)
        Dim Gradient2 As Color = Color.FromArgb(130, 170, 225)

        ' pnlTop needs a nonzero width and height here, since Bitmap rejects a zero size.
        Dim img As New Bitmap(pnlTop.Width, pnlTop.Height)
        Dim g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(img)

        Using Gradijent As New Drawing2D.LinearGradientBrush(New Point(0, 0), New Point(0, pnlTop.Height), Gradient1, Gradient2), Slova As New Font("Arial", 12, FontStyle.Bold)
            g.FillRectangle(Gradijent, New RectangleF(0, 0, pnlTop.Width, pnlTop.Height))
            ' Black text drawn at (1,3) under white text at (0,2) gives a one-pixel drop shadow
            ' down and to the right.
            g.DrawString(text, Slova, Brushes.Black, 1, 3)
            g.DrawString(text, Slova, Brushes.White, 0, 2)
        End Using

        g.Dispose()
        ' The previous picture was made here too, so it is let go once replaced.
        Dim staraSlika As Image = pnlTop.BackgroundImage
        pnlTop.BackgroundImage = img
        If staraSlika IsNot Nothing Then staraSlika.Dispose()
        ' Remembered so OutlookBar_Resize can redraw the same title at the new size.
        _CurrentText = text
    End Sub

    ''' <summary>
    ''' The method <c>PaintSplitter</c> paints a vertical gradient over the splitter bar to enhance the display of the control.
    ''' </summary>
    Private Sub PaintSplitter()
        Dim img As New Bitmap(Splitter1.Width, Splitter1.Height)
        Dim g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(img)
        Using Gradijent As New Drawing2D.LinearGradientBrush(New Point(0, 0), New Point(0, Splitter1.Height), Color.FromArgb(89, 135, 214), Color.FromArgb(3, 56, 148))
            g.FillRectangle(Gradijent, New Rectangle(0, 0, Splitter1.Width, Splitter1.Height))
        End Using
        ' Centres the grip image, e.g. width 200 and image 20 give 100 - 10 = 90; with width 201,
        ' 90.5 rounds to even, giving 90.
        Dim x As Integer = CInt((Splitter1.Width / 2) - (picGrid.Image.Width / 2))
        ' The grip keeps its own size and sits one pixel below the top edge.
        g.DrawImage(picGrid.Image, New Rectangle(x, 1, picGrid.Image.Width, picGrid.Image.Height))
        g.Dispose()
        Dim staraSlika As Image = Splitter1.BackgroundImage
        Splitter1.BackgroundImage = img
        If staraSlika IsNot Nothing Then staraSlika.Dispose()
    End Sub

    ''' <summary>
    ''' Handlers are wired before the default selection, and the toolbar and menu are rebuilt
    ''' afterwards so they reflect which buttons are visible.
    ''' </summary>
    Public Sub Initialise()
        LoadHandlers()
        LoadDefaultItems()
        ' Changes the toolbar's z-order, which WinForms uses when laying out docked siblings.
        OutlookToolbar.SendToBack()
        LoadBottomToolbar()
        PrepMenu()
    End Sub

    Private Sub OutlookBar_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Initialise()
    End Sub

    ''' <summary>
    ''' Docks each button's items panel to fill the control and leaves only the selected button's
    ''' panel visible.
    ''' </summary>
    Private Sub LoadBars()
        For Each c As Control In Me.Controls
            If TypeOf (c) Is OutlookbarButton Then
                Dim bar As OutlookbarButton = DirectCast(c, OutlookbarButton)
                If Not bar.OutlookbarItems Is Nothing Then
                    bar.OutlookbarItems.Dock = DockStyle.Fill
                    bar.OutlookbarItems.BringToFront()
                    Me.Controls.Add(bar.OutlookbarItems)
                    bar.OutlookbarItems.Visible = bar.Selected
                End If
            End If
        Next
    End Sub

    Private Sub PlacePopup()
        ' OutlookToolbar.Controls.Clear in LoadBottomToolbar removes the popup too, so it is
        ' re-added on every rebuild.
        btnPopUp.Top = 1
        OutlookToolbar.Controls.Add(btnPopUp)
    End Sub

#End Region

#Region "Event Handling"

    Private Sub OutlookBar_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        Using Okvir As New Pen(_FrameColor, 1)
            ' The rectangle is reduced by one because a 1-pixel pen includes the far edge; a
            ' 100x50 control gets a border through x 99 and y 49.
            e.Graphics.DrawRectangle(Okvir, New Rectangle(0, 0, Width - 1, Height - 1))
        End Using
    End Sub

    ''' <summary>
    ''' The body is empty, so ButtonClick causes no action here; selection goes through
    ''' ItemSelected.
    ''' </summary>
    Private Sub ButtonHandler(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub

    Private Sub ItemSelectedHandler(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Clears the flag on every button, the sender included.
        For Each c As Control In Me.Controls
            If TypeOf (c) Is OutlookbarButton Then
                Dim bar As OutlookbarButton = DirectCast(c, OutlookbarButton)
                bar.Selected = False
            End If
        Next
        ' DirectCast throws if the sender is not an OutlookbarButton; this holds because
        ' LoadHandlers attaches this handler only to button events.
        Dim bt As OutlookbarButton = DirectCast(sender, OutlookbarButton)
        PaintTopBar(bt.ButtonText)
        _CurrentButton = bt

        ' Must follow the assignment above, because LoadItems reads _CurrentButton.
        LoadItems()

        RaiseEvent ItemSelected(Me, New OutlookBarItemSelectedEventArgs(_CurrentButton))
    End Sub

    ''' <summary>
    ''' Hides every items panel, then shows only the current button's panel.
    ''' </summary>
    Private Sub LoadItems()
        For Each c As Control In Me.Controls
            If TypeOf (c) Is OutlookbarItems Then
                c.Visible = False
            End If
        Next
        ' A button without a panel leaves every panel hidden.
        If Not _CurrentButton.OutlookbarItems Is Nothing Then
            _CurrentButton.OutlookbarItems.Dock = DockStyle.Fill
            ' The Parent check adds a panel to this control only on first use, so repeated
            ' selections do not re-add it.
            If Not _CurrentButton.OutlookbarItems.Parent Is Me Then
                Me.Controls.Add(_CurrentButton.OutlookbarItems)
                Debug.WriteLine("Adding Content")
            End If
            _CurrentButton.OutlookbarItems.Visible = True
            ' Brought to front so this fill-docked panel covers the other panels.
            _CurrentButton.OutlookbarItems.BringToFront()
        End If
    End Sub

    ''' <summary>
    ''' The method <c>LoadDefaultItems</c> selects the button marked as selected, or else the first button in the control.
    ''' </summary>
    Private Sub LoadDefaultItems()
        ' The first pass takes a button already marked Selected; the second pass falls back to the
        ' first button in Controls order. With no buttons, nothing is painted and _CurrentButton
        ' is unchanged.
        For Each c As Control In Me.Controls
            If TypeOf (c) Is OutlookbarButton Then
                Dim outb As OutlookbarButton = DirectCast(c, OutlookbarButton)
                If outb.Selected Then
                    _CurrentButton = outb
                    PaintTopBar(_CurrentButton.ButtonText)
                    LoadItems()
                    Return
                End If
            End If
        Next

        For Each c As Control In Me.Controls
            If TypeOf (c) Is OutlookbarButton Then
                _CurrentButton = DirectCast(c, OutlookbarButton)
                PaintTopBar(_CurrentButton.ButtonText)
                LoadItems()
                Return
            End If
        Next
    End Sub

    Private Sub LoadHandlers()
        For Each c As Control In Me.Controls
            If TypeOf (c) Is OutlookbarButton Then
                Dim bar As OutlookbarButton = DirectCast(c, OutlookbarButton)
                ' Removing before adding keeps exactly one subscription across repeated Initialise
                ' calls and the handler attached in OutlookBar_ControlAdded; removing an
                ' unattached handler does nothing.
                RemoveHandler bar.ButtonClick, AddressOf ButtonHandler
                RemoveHandler bar.ItemSelected, AddressOf ItemSelectedHandler
                AddHandler bar.ButtonClick, AddressOf ButtonHandler
                AddHandler bar.ItemSelected, AddressOf ItemSelectedHandler
            End If
        Next
    End Sub

    Private Sub OutlookBar_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        PaintTopBar(_CurrentText)
        PaintSplitter()
        ' The toolbar is rebuilt because its width decides how many compact buttons fit.
        LoadBottomToolbar()
        Refresh()
    End Sub

    Private Sub OutlookBar_ControlAdded(ByVal sender As Object, ByVal e As System.Windows.Forms.ControlEventArgs) Handles MyBase.ControlAdded
        If TypeOf e.Control Is OutlookbarButton Then
            Dim bar As OutlookbarButton = DirectCast(e.Control, OutlookbarButton)
            ' Every button is stacked at the bottom at 32 pixels, the same distance
            ' Splitter1_MouseMove uses to hide or show one button.
            bar.Dock = DockStyle.Bottom
            bar.Height = 32
            AddHandler bar.ButtonClick, AddressOf ButtonHandler
        End If
    End Sub

    Public Sub PrepMenu()
        ' Each visible, clickable button gets a menu entry, and the button keeps a reference to
        ' its own MenuItem.
        If Not ContextMenu1 Is Nothing Then ContextMenu1.MenuItems.Clear()
        For Each c As Control In Me.Controls
            If TypeOf (c) Is OutlookbarButton And c.Visible Then
                Dim outbutton As OutlookbarButton = DirectCast(c, OutlookbarButton)
                If outbutton.AllowClick Then
                    outbutton.MenuItem = ContextMenu1.MenuItems.Add(outbutton.ButtonText)
                End If
            End If
        Next
    End Sub

    Private Sub Splitter1_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Splitter1.MouseMove
        If e.Button = MouseButtons.Left Then
            ' e.Y is relative to the splitter. Dragging more than one button height below it hides
            ' the last visible button, and more than 32 above shows the first hidden one. Each
            ' qualifying move event changes one button.
            If e.Y > 32 Then ' Move Button down
                Dim bt As OutlookbarButton = GetLastVisibleButton()
                If Not bt Is Nothing Then
                    bt.Visible = False
                    LoadBottomToolbar()
                End If
            ElseIf e.Y < -32 Then ' Move Button up
                Dim bt As OutlookbarButton = getFirstHiddenButton()
                If Not bt Is Nothing Then
                    bt.Visible = True
                    LoadBottomToolbar()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the first hidden button in the control.
    ''' </summary>
    ''' <returns>The <c>OutlookbarButton</c>, or <c>Nothing</c> if not found.</returns>
    ''' <remarks>This function is used to find the button to unhide when the splitter is moved.</remarks>
    Private Function getFirstHiddenButton() As OutlookbarButton
        For Each c As Control In Me.Controls
            If TypeOf (c) Is OutlookbarButton Then
                Dim outb As OutlookbarButton = DirectCast(c, OutlookbarButton)
                ' Returns the first match in Controls order; buttons with AllowClick off are never
                ' restored.
                If outb.AllowClick And outb.Visible = False Then
                    Return outb
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the last visible button in the control.
    ''' </summary>
    ''' <returns>The <c>OutlookbarButton</c>, or <c>Nothing</c> if not found.</returns>
    ''' <remarks>This function is used to find the button to hide when the splitter is moved.</remarks>
    Private Function GetLastVisibleButton() As OutlookbarButton
        Dim bt As OutlookbarButton = Nothing
        For Each c As Control In Me.Controls
            If TypeOf (c) Is OutlookbarButton Then
                Dim outb As OutlookbarButton = DirectCast(c, OutlookbarButton)
                If outb.AllowClick And outb.Visible Then
                    ' The variable keeps being overwritten, so the last match in Controls order
                    ' wins.
                    bt = outb
                End If
            End If
        Next
        Return bt
    End Function

    Private Sub LoadBottomToolbar()
        OutlookToolbar.Controls.Clear()
        PlacePopup()

        ' Grows by one slot per hidden button, e.g. the third goes from Length 2 to ReDim(2),
        ' Length 3, stored at index 2. Unlike getFirstHiddenButton, this also counts buttons with
        ' AllowClick off.
        Dim hiddenButtons() As OutlookbarButton = Nothing
        For Each c As Control In Me.Controls
            If TypeOf (c) Is OutlookbarButton Then
                Dim outbutton As OutlookbarButton = DirectCast(c, OutlookbarButton)
                If outbutton.Visible = False Then
                    Dim UBound As Integer
                    If hiddenButtons Is Nothing Then
                        UBound = 0
                    Else
                        UBound = hiddenButtons.Length
                    End If

                    ReDim Preserve hiddenButtons(UBound)
                    hiddenButtons(UBound) = outbutton
                End If
            End If
        Next

        If Not hiddenButtons Is Nothing Then
            ' Starts left of the popup; a 300-wide toolbar with a 16-wide popup gives 300 - 16 -
            ' 16 + 2 = 270.
            Dim sx As Integer = OutlookToolbar.Width - btnPopUp.Width - btnPopUp.Width + 2
            ' Reversed so the last hidden button in Controls order sits rightmost, next to the
            ' popup.
            Array.Reverse(hiddenButtons)
            For Each btn As OutlookbarButton In hiddenButtons
                OutlookToolbar.Controls.Add(btn.FancyButton)
                btn.FancyButton.Left = sx
                btn.FancyButton.Top = 1
                sx = sx - (btn.FancyButton.Width)
                ' Each button steps left by its own width, e.g. 24-wide buttons from 270 land at
                ' 270, 246, 222 and so on. Any button whose left edge reaches 0 or less is hidden
                ' and stays reachable through the menu.
                If btn.FancyButton.Left > 0 Then
                    btn.FancyButton.Visible = True
                Else
                    btn.FancyButton.Visible = False
                End If
            Next
        End If
    End Sub

    Private Sub btnPopUp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPopUp.Click
        ' The menu opens at the popup's top-right corner.
        ContextMenu1.Show(btnPopUp, New Point(btnPopUp.Width, 0))
    End Sub

#End Region

End Class
