Imports System.Design
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms.Design
Imports System.Drawing.Design


''' <summary>
''' Panel that docks to the top, holds a ButtonCollection whose members become its child controls,
''' and paints a vertical gradient, two bottom lines and an optional right-aligned image behind
''' them.
''' </summary>
Public Class ToolBarEx
    Inherits Panel
#Region "Private Members"
    ''' <summary>
    ''' The constructor hooks this collection's ItemAdded and ItemRemoved events, and the Buttons
    ''' setter moves those hooks to any replacement collection, so adding to the collection is what
    ''' makes a button appear on the toolbar.
    ''' </summary>
    Private _Buttons As New ButtonCollection
    Private _LineColor As Color = Color.White
    Private _LineColor2 As Color = Color.White
    ''' <summary>
    ''' Size given to every non-separator button; separators take only its height and a fixed width
    ''' of 4.
    ''' </summary>
    Private _buttonSize As New Size(32, 32)
    Private _Image As Image
    Private _BackColor2 As Color = Color.White

#End Region
#Region "Private Functions"
    ''' <summary>
    ''' Double buffering cuts flicker while painting. With AllPaintingInWmPaint off, background
    ''' erasing still runs as a separate step before OnPaint fills the gradient.
    ''' </summary>
    Private Sub SetDefaultControlStyles()
        Me.SetStyle(ControlStyles.DoubleBuffer, True)
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint, False)
    End Sub
    ''' <summary>
    ''' The sender is the button that was added, so the cast expects a ToolbarButtonEx; any other
    ''' type throws here.
    ''' </summary>
    Private Sub ButtonAdded(ByVal sender As Object)
        DodajDugme(CType(sender, ToolbarButtonEx))
        Me.Invalidate()
    End Sub
    Private Sub ButtonRemoved(ByVal sender As Object)
        Me.Controls.Remove(CType(sender, Control))
        Me.Invalidate()
    End Sub
    ''' <summary>
    ''' Runs from the ButtonSize setter and again on every paint, so sizes set directly on a button
    ''' are overwritten at the next repaint.
    ''' </summary>
    Private Sub ResizeButtons()
        Dim Button As ToolbarButtonEx

        For Each Button In _Buttons
            If Button.Style = ButtonStyle.Separator Then
                Button.Height = _buttonSize.Height
                Button.Width = 4
            Else
                Button.Size = _buttonSize
            End If
        Next
    End Sub

    ''' <summary>
    ''' Copies the toolbar's current size and both colours into the new button at add time; later
    ''' colour changes reach existing buttons through the BackColor and BackColor2 setters.
    ''' </summary>
    Private Sub DodajDugme(ByVal Dugme As ToolbarButtonEx)
        With Dugme

            .DefaulSize = Me.ButtonSize
            .Width = _buttonSize.Width
            .Height = _buttonSize.Height
            .BackColor = Me.BackColor
            .BackColor2 = Me.BackColor2

        End With
        Me.Controls.Add(Dugme)
    End Sub
#End Region
#Region "Public Members"
    ''' <summary>
    ''' Content visibility makes the designer serialize the buttons inside the collection rather
    ''' than the collection reference.
    ''' </summary>
    <Category("Behavior"), _
    Description("Collection of buttons."), _
    DesignerSerializationVisibility(DesignerSerializationVisibility.Content)> _
    Property Buttons() As ButtonCollection
        Get
            Return _Buttons
        End Get
        Set(ByVal Value As ButtonCollection)
            ' The add and remove handlers move to the new collection.
            RemoveHandler _Buttons.ItemAdded, AddressOf Me.ButtonAdded
            RemoveHandler _Buttons.ItemRemoved, AddressOf Me.ButtonRemoved
            ' Items already inside Value raise no ItemAdded, so they are not added as child
            ' controls here; only later additions are.
            _Buttons = Value
            AddHandler _Buttons.ItemAdded, AddressOf Me.ButtonAdded
            AddHandler _Buttons.ItemRemoved, AddressOf Me.ButtonRemoved
        End Set
    End Property

    Property ButtonSize() As Size
        Get
            Return _buttonSize
        End Get
        Set(ByVal Value As Size)
            ' No Invalidate is needed for sizing, because ResizeButtons applies the new size at
            ' once.
            _buttonSize = Value
            ResizeButtons()
        End Set
    End Property
    <Category("Appearance"), _
    Description("The color of the line under the toolbar.")> _
    Public Property LineColor() As Color
        Get
            Return _LineColor
        End Get
        Set(ByVal Value As Color)
            _LineColor = Value
            Me.Invalidate()
        End Set
    End Property
    <Category("Appearance"), _
    Description("The color of the secon line under the toolbar.")> _
    Public Property LineColor2() As Color
        Get
            Return _LineColor2
        End Get
        Set(ByVal Value As Color)
            _LineColor2 = Value
            Me.Invalidate()
        End Set
    End Property
    <Category("Appearance"), _
    Description("The icon for the button.")> _
    Public Property Image() As Image
        Get
            Return _Image
        End Get
        Set(ByVal value As Image)
            ' A non-null image is copied into a new Bitmap that the toolbar holds itself. If the
            ' copy throws, _Image keeps its previous value.
            If value Is Nothing Then
                _Image = Nothing
            Else
                Try
                    _Image = New System.Drawing.Bitmap(value)
                Catch
                End Try
            End If
            Me.Invalidate()
        End Set
    End Property
    <Category("Appearance"), _
    Description("The color of the end point of gradient.")> _
    Public Property BackColor2() As Color
        Get
            Return _BackColor2
        End Get
        Set(ByVal Value As Color)
            _BackColor2 = Value
            Dim Button As ToolbarButtonEx
            ' Pushes the new end colour to every button so their gradients match the toolbar's.
            For Each Button In Buttons
                Button.BackColor2 = BackColor2
            Next
            Me.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Overridden only so a new start colour is also pushed to every button.
    ''' </summary>
    Public Overrides Property BackColor() As System.Drawing.Color
        Get
            Return MyBase.BackColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            MyBase.BackColor = Value
            Dim Button As ToolbarButtonEx
            For Each Button In Buttons
                Button.BackColor = Me.BackColor
            Next
            Me.Invalidate()
        End Set
    End Property

#End Region
#Region "Public Functions"
    Sub New()
        MyBase.New()
        Me.Dock = DockStyle.Top
        SetDefaultControlStyles()
        ' Add the handlers for our ButtonCollection events
        AddHandler _Buttons.ItemAdded, AddressOf Me.ButtonAdded
        AddHandler _Buttons.ItemRemoved, AddressOf Me.ButtonRemoved

    End Sub
#End Region
#Region "OnEvents"
    ''' <summary>
    ''' Order matters: buttons are resized before being laid out, and the gradient, lines and image
    ''' are drawn on the panel behind its child buttons.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)
        ResizeButtons()


        ' Gradient runs top to bottom, from BackColor at y=0 to BackColor2 at the bottom edge.
        Using Gradijent As New LinearGradientBrush(New Point(0, 0), New Point(0, Me.Height), Me.BackColor, Me.BackColor2)
            e.Graphics.FillRectangle(Gradijent, New RectangleF(0, 0, Me.Width, Me.Height))
        End Using
        Using Linija As New Pen(_LineColor, 1), Linija2 As New Pen(_LineColor2, 1)
            ' The two lines fill the last two pixel rows, e.g. with Height 40 they fall on y=38
            ' (LineColor) and y=39 (LineColor2).
            e.Graphics.DrawLine(Linija, 0, Me.Height - 2, Me.Width, Me.Height - 2)
            e.Graphics.DrawLine(Linija2, 0, Me.Height - 1, Me.Width, Me.Height - 1)
        End Using
        If (_Image IsNot Nothing) Then
            ' The image is stretched into a 200-pixel-wide box at the right edge, inset 4 pixels
            ' top and bottom, e.g. Width 600 and Height 40 give x=400, y=4, 200 by 32.
            Dim rectImage As New Rectangle(Me.Width - 200, 4, 200, Me.Height - 8)
            e.Graphics.DrawImage(_Image, rectImage)

        End If
        Try
            ' Places the buttons left to right from x=0 and y=0, with no margin and no gap.
            AlignButtons.ButtonsReorder(Buttons, HowReorder.Horizontal, 0, 0)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Clicking the bare toolbar moves keyboard focus to it.
    ''' </summary>
    Protected Overrides Sub OnClick(ByVal e As System.EventArgs)
        MyBase.OnClick(e)
        Me.Focus()
    End Sub
#End Region

    Private Sub ToolBarEx_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize

        ' Repainting on resize redraws the gradient, the lines and the right-aligned image for the
        ' new size.
        Me.Invalidate()
    End Sub
End Class
Friend Class AlignButtons
    ''' <summary>
    ''' Positions each button in the collection. The parent control is read from the first item, so
    ''' the empty check must come first.
    ''' </summary>
    Public Shared Sub ButtonsReorder(ByRef aObjects As ButtonCollection, ByVal rType As HowReorder, Optional ByVal iMargin As Integer = 0, Optional ByVal iSpacer As Integer = 0)

        If aObjects.Equals(Nothing) Then
            Exit Sub
        End If

        If aObjects.Count = 0 Then
            Exit Sub
        End If



        Dim oParent As Control = aObjects.Item(0).Parent
        Dim lParentWidth As Integer = oParent.Width


        Dim iWidth As Integer = 0
        Dim iHeight As Integer = 0
        Dim obj As Control = Nothing
        For Each obj In aObjects
            iWidth += obj.Width
            iHeight += obj.Height
        Next

        Dim iMoveX As Integer = 0
        Dim iMoveY As Integer = 0

        Select Case rType
            Case HowReorder.Horizontal
                iMoveX = iMargin
                iMoveY = 0

                ' Only visible buttons are placed and advance the position, so hidden ones leave
                ' no gap. With margin 0, spacer 0 and widths 32, 4 and 32, the Left values come
                ' out as 0, 32 and 36.
                For Each obj In aObjects
                    If obj.Visible Then
                        obj.Left = iMoveX
                        obj.Top = iMoveY
                        iMoveX = iMoveX + iSpacer + obj.Width
                    End If

                Next
            Case HowReorder.Vertical


                iMoveX = iMargin
                iMoveY = Convert.ToInt32((lParentWidth - obj.Height) / 2)

                For Each obj In aObjects
                    obj.Top = iMoveX
                    obj.Left = iMoveY
                    iMoveX = iMoveX + iSpacer + obj.Width
                Next
        End Select

    End Sub

End Class
