' Hosts PrintField child controls on a bordered, double-buffered surface and keeps one selection
' collection that mouse, keyboard and alignment commands all act on. Dragging on the empty surface
' draws a dashed rubber-band frame on screen. On release, every field whose screen rectangle
' intersects the frame is added to the selection. The Friend *Action methods pass each move,
' resize, press and release on to every selected field, and SuspendTrace can switch the moves and
' resizes off. The Uravnaj/Izjednaci methods align or size the selection against
' SelectedFieldInGroup.
Imports System.ComponentModel

Public Class EditorSurface
    Inherits System.Windows.Forms.ContainerControl

    ''' <summary>
    ''' True from a MouseDown on the surface until MouseUp; MyMouseMove draws the rubber band only
    ''' while it is set.
    ''' </summary>
    Private bHaveMouse As Boolean
    Private ptOriginal As Point
    ''' <summary>
    ''' Holds the frame corner last drawn, or -1 in X when no frame is on screen, so the next draw
    ''' knows whether an old frame must be erased first.
    ''' </summary>
    Private ptLast As Point
    Private _SelectedFields As SelectedFieldsCollection
    Private _shiftDown As Boolean
    ''' <summary>
    ''' While True, the move and resize methods return at once; MouseUpAction and the arrow-key
    ''' handler set it back to False.
    ''' </summary>
    Private _suspendTrace As Boolean
    Private _SelectedFieldInGroup As PrintField

    <Browsable(False)> _
    Public Property SelectedFieldInGroup As PrintField
        Get
            Return _SelectedFieldInGroup
        End Get
        Set(value As PrintField)
            _SelectedFieldInGroup = value
        End Set
    End Property

    <Browsable(False)> _
    Public Property SelectedFields As SelectedFieldsCollection
        Get
            Return _SelectedFields
        End Get
        Set(value As SelectedFieldsCollection)
            _SelectedFields = value
        End Set
    End Property

    Public Delegate Sub ItemAddedHandler(sender As Object, e As EventArgs)
    Public Delegate Sub SelectionClearedHandler(sender As Object, e As EventArgs)

    Public Event ItemAdded As ItemAddedHandler
    Public Event SelectionCleared As SelectionClearedHandler

    Friend ReadOnly Property ShiftDown As Boolean
        Get
            Return _shiftDown
        End Get
    End Property

    Friend Property SuspendTrace As Boolean
        Get
            Return _suspendTrace
        End Get
        Set(value As Boolean)
            _suspendTrace = value
        End Set
    End Property

    ''' <summary>
    ''' Gives each field the active size bar and resize mode before it resizes, so every selected
    ''' field handles the same mouse event the same way.
    ''' </summary>
    Friend Sub FieldResizeAction(e As MouseEventArgs, CurrentSizeBar As SizeBar, ResizeMode As Boolean)

        If _SelectedFields Is Nothing Then
            Exit Sub
        End If

        If SuspendTrace Then
            Exit Sub
        End If

        For Each Field As PrintField In _SelectedFields
            Field.ResizeMode = ResizeMode
            Field.CurrentSizeBar = CurrentSizeBar
            Field.ResizingField(e)
        Next
    End Sub

    ''' <summary>
    ''' Keyboard variant, reached through Ctrl+arrow in EditorSurface_KeyDown; each field reads the
    ''' key itself.
    ''' </summary>
    Friend Sub FieldResizeAction(e As KeyEventArgs)


        If _SelectedFields Is Nothing Then
            Exit Sub
        End If

        If SuspendTrace Then
            Exit Sub
        End If

        For Each Field As PrintField In _SelectedFields
            Field.ResizingField(e)
        Next
    End Sub

    Friend Sub MouseMoveAction(e As MouseEventArgs)
        If _SelectedFields Is Nothing Then
            Exit Sub
        End If

        If SuspendTrace Then
            Exit Sub
        End If

        For Each Field As PrintField In _SelectedFields
            Field.MovingField(e)
            ' Marks the field as moved until MouseUpAction clears the flag.
            Field.FieldMoved = True
        Next

    End Sub

    Friend Sub KeyMoveAction(e As System.Windows.Forms.KeyEventArgs)
        If _SelectedFields Is Nothing Then
            Exit Sub
        End If

        If SuspendTrace Then
            Exit Sub
        End If

        For Each Field As PrintField In _SelectedFields
            Field.MovingField(e)
            Field.FieldMoved = True
        Next
    End Sub

    Friend Sub MouseUpAction(e As MouseEventArgs)

        If _SelectedFields Is Nothing Then
            Exit Sub
        End If

        ' Worked out once for the whole collection before any field's MouseUpAction runs, so every
        ' field gets the same answer.
        Dim OutOfParent As Boolean = _SelectedFields.IsOutOfParent()
        _suspendTrace = False
        For Each Field As PrintField In _SelectedFields
            Field.MouseUpAction(OutOfParent)
            Field.FieldMoved = False
        Next
    End Sub

    Friend Sub MouseDownAction(e As MouseEventArgs)
        If _SelectedFields Is Nothing Then
            Exit Sub
        End If

        For Each Field As PrintField In _SelectedFields
            ' Clears the group flag on every field before passing on the press.
            Field.SelectedInGroup = False
            Field.MouseDownAction(e)
        Next
    End Sub

    Friend Sub AddToSelection(ByVal Field As PrintField)
        ' The collection can be replaced with Nothing through the SelectedFields setter, so it is
        ' created again here when needed.
        If _SelectedFields Is Nothing Then
            _SelectedFields = New SelectedFieldsCollection()
        End If

        Field.SelectedInGroup = False
        _SelectedFields.Add(Field)
        ' The added field, not the surface, is the sender of ItemAdded.
        RaiseEvent ItemAdded(Field, New EventArgs())
    End Sub

    Friend Sub RemoveFromSelection(ByVal field As PrintField)
        If _SelectedFields IsNot Nothing Then
            _SelectedFields.Remove(field)
        End If
    End Sub

    ''' <summary>
    ''' Turns SelectedMode off on each field before emptying the collection; SelectionCleared is
    ''' raised even when the collection is Nothing.
    ''' </summary>
    Public Sub ClearSelection()
        If _SelectedFields IsNot Nothing Then

            For Each field As PrintField In _SelectedFields
                field.SelectedMode = False
            Next

            _SelectedFields.Clear()
        End If
        RaiseEvent SelectionCleared(Me, New EventArgs())
    End Sub

    ''' <summary>
    ''' Treats each child control as a PrintField and raises ItemAdded once per field.
    ''' </summary>
    Public Sub SelectAll()
        For Each field As PrintField In Me.Controls
            AddToSelection(field)
        Next
    End Sub

    Public Sub New()
        MyBase.New()

        _SelectedFields = New SelectedFieldsCollection()
        SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        SetStyle(ControlStyles.DoubleBuffer, True)
        SetStyle(ControlStyles.ResizeRedraw, True)
        SetStyle(ControlStyles.UserPaint, True)
    End Sub

    Private Sub EditorSurface_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown

        ' Shift is only recorded, arrow keys fall through to the move or resize below, and every
        ' other key is ignored.
        Select Case e.KeyCode
            Case Keys.ShiftKey
                _shiftDown = True
                Return
            Case Keys.Left, Keys.Up, Keys.Right, Keys.Down
            Case Else
                Return
        End Select

        ' Ctrl+arrow resizes and a plain arrow moves; both clear SuspendTrace first so that a
        ' suspension left over does not swallow the key.
        If e.Control Then
            Me.SuspendTrace = False
            FieldResizeAction(e)
        Else
            Me.SuspendTrace = False
            KeyMoveAction(e)
        End If
    End Sub

    Private Sub EditorSurface_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp

        Select Case e.KeyCode
            Case Keys.ShiftKey
                _shiftDown = False
                Return
        End Select

    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        ' Width - 1 and Height - 1 keep the gray border on the last visible pixel column and row.
        e.Graphics.DrawRectangle(Pens.Gray, 0, 0, Width - 1, Height - 1)
    End Sub

    Private Sub EditorSurface_Enter(sender As Object, e As EventArgs) Handles MyBase.Enter
        ' Taking focus on enter and on click lets arrow keys reach KeyDown.
        Focus()
    End Sub

    Protected Overrides Sub OnClick(e As EventArgs)
        MyBase.OnClick(e)
        Focus()
    End Sub

    ''' <summary>
    ''' Turns two client points into a screen rectangle with non-negative size whatever the drag
    ''' direction; for points (50,40) and (10,70) it takes X from the second, Y from the first,
    ''' width 40 and height 30, after both are shifted to screen coordinates.
    ''' </summary>
    Private Function GetReversibleRectangle(ByVal p1 As Point, ByVal p2 As Point) As Rectangle
        Dim r As Rectangle

        p1 = PointToScreen(p1)
        p2 = PointToScreen(p2)

        If p1.X < p2.X Then
            r.X = p1.X
            r.Width = p2.X - p1.X
        Else
            r.X = p2.X
            r.Width = p1.X - p2.X
        End If

        If p1.Y < p2.Y Then
            r.Y = p1.Y
            r.Height = p2.Y - p1.Y
        Else
            r.Y = p2.Y
            r.Height = p1.Y - p2.Y
        End If
        Return r
    End Function

    Private Sub MyDrawReversibleRectangle(ByVal p1 As Point, ByVal p2 As Point)
        Dim r As Rectangle = GetReversibleRectangle(p1, p2)
        ' DrawReversibleFrame inverts screen pixels, so drawing the same rectangle a second time
        ' erases it, and the mouse handlers rely on this.
        ControlPaint.DrawReversibleFrame(r, BackColor, FrameStyle.Dashed)
    End Sub

    Public Sub MyMouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseDown
        bHaveMouse = True
        ptOriginal.X = e.X
        ptOriginal.Y = e.Y
        ' -1 means no frame has been drawn yet for this press.
        ptLast.X = -1
        ptLast.Y = -1
    End Sub

    Public Sub MyMouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseUp
        bHaveMouse = False

        ' Only a drag that drew a frame erases it and selects fields; a plain click leaves ptLast
        ' at -1, and the selection has already been cleared by OnMouseDown.
        If ptLast.X <> -1 Then
            MyDrawReversibleRectangle(ptOriginal, ptLast)
            ' Must run before the points are reset below, because CheckSelectedObjects reads
            ' ptOriginal and ptLast.
            CheckSelectedObjects()

        End If
        ptLast.X = -1
        ptLast.Y = -1
        ptOriginal.X = -1
        ptOriginal.Y = -1
        Invalidate()
    End Sub

    Public Sub MyMouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseMove
        Dim ptEnd As Point
        ptEnd.X = e.X
        ptEnd.Y = e.Y

        If bHaveMouse Then
            ' Erases the previous frame, then draws the new one, so only one frame is visible at a
            ' time.
            If ptLast.X <> -1 Then
                MyDrawReversibleRectangle(ptOriginal, ptLast)
            End If

            ptLast = ptEnd
            MyDrawReversibleRectangle(ptOriginal, ptEnd)
        End If
    End Sub

    Private Sub CheckSelectedObjects()
        For Each field As PrintField In Controls
            ' Both rectangles are in screen coordinates, so the field's position and the frame can
            ' be compared directly.
            Dim rect As Rectangle = field.RectangleToScreen(field.ClientRectangle)
            If rect.IntersectsWith(GetReversibleRectangle(ptOriginal, ptLast)) Then
                AddToSelection(field)
            End If
        Next
        If SelectedFields IsNot Nothing Then
            If SelectedFields.Count > 1 Then
                ' When the frame caught more than one field, the first in the collection is
                ' flagged SelectedInGroup.
                SelectedFields.Item(0).SelectedInGroup = True
            End If
        End If
    End Sub


    Private Sub EditorSurface_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        Invalidate()
    End Sub

    ''' <summary>
    ''' Marking the arrows as input keys sends them to KeyDown instead of moving focus to another
    ''' control.
    ''' </summary>
    Protected Overrides Function IsInputKey(keyData As Keys) As Boolean
        Select Case keyData
            Case Keys.Left, Keys.Up, Keys.Right, Keys.Down
                Return True
        End Select
        Return MyBase.IsInputKey(keyData)
    End Function


    ''' <summary>
    ''' Moves each selected field's left edge to that of SelectedFieldInGroup; nothing changes while
    ''' that is Nothing.
    ''' </summary>
    Public Sub UravnajLevo()

        For Each field As PrintField In _SelectedFields
            If SelectedFieldInGroup IsNot Nothing Then
                field.Left = SelectedFieldInGroup.Left
            End If
        Next
    End Sub


    Public Sub UravnajDesno()

        For Each field As PrintField In _SelectedFields
            If SelectedFieldInGroup IsNot Nothing Then
                ' Lines up right edges: with a reference field at Left 100 and Width 80 (right
                ' edge 180), a field 50 wide gets Left 100 - (50 - 80) = 130, so its right edge is
                ' also 180.
                field.Left = SelectedFieldInGroup.Left - (field.Width - SelectedFieldInGroup.Width)
            End If
        Next
    End Sub

    Public Sub UravnajGore()

        For Each field As PrintField In _SelectedFields
            If SelectedFieldInGroup IsNot Nothing Then
                field.Top = SelectedFieldInGroup.Top
            End If
        Next
    End Sub

    Public Sub UravnajDole()

        For Each field As PrintField In _SelectedFields
            If SelectedFieldInGroup IsNot Nothing Then
                ' Lines up bottom edges the same way: Top = reference Top + reference Height - own
                ' Height.
                field.Top = SelectedFieldInGroup.Top - (field.Height - SelectedFieldInGroup.Height)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Copies the reference field's height to every selected field.
    ''' </summary>
    Public Sub IzjednaciVisinu()

        For Each field As PrintField In _SelectedFields
            If SelectedFieldInGroup IsNot Nothing Then
                field.Height = SelectedFieldInGroup.Height
            End If
        Next
    End Sub

    ''' <summary>
    ''' Copies the reference field's width to every selected field.
    ''' </summary>
    Public Sub IzjednaciSirinu()

        For Each field As PrintField In _SelectedFields
            If SelectedFieldInGroup IsNot Nothing Then
                field.Width = SelectedFieldInGroup.Width
            End If
        Next
    End Sub

    Public Sub IzjednaciVisinuSirinu()

        For Each field As PrintField In _SelectedFields
            If SelectedFieldInGroup IsNot Nothing Then
                field.Height = SelectedFieldInGroup.Height
                field.Width = SelectedFieldInGroup.Width
            End If
        Next
    End Sub

    Protected Overrides Sub OnMouseDown(e As System.Windows.Forms.MouseEventArgs)
        ' The base call raises MouseDown, which starts the rubber band in MyMouseMove's handlers,
        ' and then any press on the surface clears the current selection.
        MyBase.OnMouseDown(e)
        ClearSelection()
    End Sub
End Class
