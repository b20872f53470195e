' A Windows Forms text field for an editor surface that can be selected, moved and resized with
' the mouse or arrow keys, plus a typed collection of the selected fields. While selected, the
' control grows by 6 px on every side to make room for eight handles, and the Real* properties
' subtract that margin again. Mouse and key input is forwarded to the parent, which is cast to
' EditorSurface, so the field must sit directly on one. During a drag the field draws XOR frames
' on screen through MovingField or ResizingField, and MouseUpAction erases the last frame and
' applies its location and size. Adding a field to or removing it from SelectedFieldsCollection
' switches its SelectedMode.
Imports System.Drawing.Drawing2D

Public Class PrintField
        Inherits Control
#Region " Private Fields "
        ''' <summary>
        ''' Mouse-down point in this control's client coordinates; drag deltas in MovingField and
        ''' ResizingField and the 2 px move threshold in OnMouseMove are measured from it.
        ''' </summary>
        Private _startPoint As Point
        ''' <summary>
        ''' Both hold screen coordinates of the inner rectangle without the 6 px margin. _lastRect
        ''' is the frame currently XOR-drawn on screen, or the default empty rectangle when none is;
        ''' drawing the same frame twice erases it, so it must always match what is on screen.
        ''' </summary>
        Private _currentRect, _lastRect As Rectangle
        ''' <summary>
        ''' Set by MovingField when the dragged rectangle no longer touches the parent's client
        ''' area.
        ''' </summary>
        Private _outOfParent As Boolean
        Private _selectedMode As Boolean
        ''' <summary>
        ''' Record which way ResizeOnSelect last changed the bounds, so the margin is added or
        ''' removed only once; _resizedDown starts True because a new field is unselected and at its
        ''' real size.
        ''' </summary>
        Private _resizedUp As Boolean, _resizedDown As Boolean = True
        ''' <summary>
        ''' Set by keyboard moves or through FieldMoved; MouseUpAction applies a traced move only
        ''' while it is True.
        ''' </summary>
        Private _fieldMoved As Boolean
        Private _resizeMode As Boolean
        ''' <summary>
        ''' Handle under the pointer, set by DetectSizeBar on hover and used by ResizingField once
        ''' MouseDownAction turns on resize mode.
        ''' </summary>
        Private _currentSizeBar As SizeBar = SizeBar.None
        Private _SelectedInGroup As Boolean
        Private _TextAlign As StringAlignment
#End Region

#Region " Public Properties "
        Public Property SartPoint() As Point
            Get
                Return _startPoint
            End Get
            Set(ByVal Value As Point)

                _startPoint = Value
            End Set
        End Property
        ''' <summary>
        ''' The setter raises InSelectedMode only when the field becomes selected, then lets
        ''' ResizeOnSelect add or remove the handle margin before repainting.
        ''' </summary>
        Public Property SelectedMode() As Boolean
            Get
                Return _selectedMode
            End Get
            Set(ByVal Value As Boolean)
                _selectedMode = Value
                If _selectedMode Then
                    RaiseEvent InSelectedMode(Me, New System.EventArgs)
                End If
                ResizeOnSelect()
                Invalidate()
            End Set
        End Property
        Public Property FieldMoved() As Boolean
            Get
                Return _fieldMoved
            End Get
            Set(ByVal Value As Boolean)
                _fieldMoved = Value
            End Set
        End Property

        Public Property OutOfParent() As Boolean
            Get
                Return _outOfParent
            End Get
            Set(ByVal Value As Boolean)
                _outOfParent = Value
            End Set
        End Property

        Public Property ResizeMode() As Boolean
            Get
                Return _resizeMode
            End Get
            Set(ByVal Value As Boolean)
                _resizeMode = Value
            End Set
        End Property

        Public Property CurrentSizeBar() As SizeBar
            Get
                Return _currentSizeBar
            End Get
            Set(ByVal Value As SizeBar)
                _currentSizeBar = Value
            End Set
        End Property
        ''' <summary>
        ''' Setting True registers this field as the parent's SelectedFieldInGroup, which needs an
        ''' EditorSurface parent; DrawSizeBars uses the flag to invert the handle colours.
        ''' </summary>
        Public Property SelectedInGroup() As Boolean
            Get
                Return _SelectedInGroup
            End Get
            Set(ByVal Value As Boolean)
                _SelectedInGroup = Value
                If _SelectedInGroup Then
                    CType(Me.Parent, EditorSurface).SelectedFieldInGroup = Me
                End If
                Invalidate()
            End Set
        End Property
        ''' <summary>
        ''' Removes the selection margin, so a selected field of 112 x 42 reports 100 x 30.
        ''' </summary>
        Public ReadOnly Property RealSize() As Size
            Get
                If SelectedMode Then
                    Return New Size(Width - 12, Height - 12)
                Else
                    Return MyBase.Size
                End If
            End Get
        End Property
        ''' <summary>
        ''' Adds back the 6 px margin offset, e.g. a selected field at (14, 14) reports (20, 20).
        ''' </summary>
        Public ReadOnly Property RealLocation() As Point
            Get
                If SelectedMode Then
                    Return New Point(Left + 6, Top + 6)
                Else
                    Return MyBase.Location
                End If
            End Get
        End Property
        Public ReadOnly Property RealWidth() As Integer
            Get
                If SelectedMode Then
                    Return Width - 12
                Else
                    Return Width
                End If
            End Get
        End Property
        Public ReadOnly Property RealHeight() As Integer
            Get
                If SelectedMode Then
                    Return Height - 12
                Else
                    Return Height
                End If
            End Get
        End Property
        Public Property TextAlign() As StringAlignment
            Get
                Return _TextAlign
            End Get
            Set(ByVal Value As StringAlignment)
                _TextAlign = Value
                RaiseEvent UravnanjeChanged(Me, New System.EventArgs)
                Invalidate()
            End Set
        End Property
        ''' <summary>
        ''' Converts pixels to millimetres as pixels / DPI * 25.4, so 96 px at 96 DPI gives 25.4 mm.
        ''' A Graphics is created from the parent on every call, so a parent is required.
        ''' </summary>
        Public ReadOnly Property WidthInMilimeters() As Double
            Get
                Using g As Graphics = Parent.CreateGraphics
                    Return RealWidth / g.DpiX * 25.4
                End Using
            End Get
        End Property
        Public ReadOnly Property HeightInMilimeters() As Double
            Get
                Using g As Graphics = Parent.CreateGraphics
                    Return RealHeight / g.DpiY * 25.4
                End Using
            End Get
        End Property

        ''' <summary>
        ''' Based on RealLocation, so the value is measured from the parent's client origin and
        ''' ignores the selection margin.
        ''' </summary>
        Public ReadOnly Property LeftInMilimeters() As Double
            Get
                Using g As Graphics = Parent.CreateGraphics
                    Return RealLocation.X / g.DpiX * 25.4
                End Using
            End Get
        End Property
        Public ReadOnly Property TopInMilimeters() As Double
            Get
                Using g As Graphics = Parent.CreateGraphics
                    Return RealLocation.Y / g.DpiY * 25.4
                End Using
            End Get
        End Property
#End Region

#Region " Public Events "
        Public Delegate Sub InSelectedModeHandler(ByVal sender As Object, ByVal e As EventArgs)
        Public Delegate Sub UravnanjeChangedHandler(ByVal sender As Object, ByVal e As EventArgs)
        Public Event UravnanjeChanged As UravnanjeChangedHandler
        Public Event InSelectedMode As InSelectedModeHandler
#End Region
#Region " Constructor "
        ''' <summary>
        ''' User paint with double buffering makes OnPaint draw the whole control without flicker,
        ''' and ResizeRedraw repaints when ResizeOnSelect changes the size. SizeAll is the cursor
        ''' shown when no handle is under the pointer.
        ''' </summary>
        Public Sub New()
            SetStyle(ControlStyles.AllPaintingInWmPaint, True)
            SetStyle(ControlStyles.DoubleBuffer, True)
            SetStyle(ControlStyles.ResizeRedraw, True)
            SetStyle(ControlStyles.UserPaint, True)
            Me.Cursor = Cursors.SizeAll
            If tTip Is Nothing Then
                tTip = New ToolTip
            End If
        End Sub
#End Region

#Region " Overrides "
        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            ' Brings the bounds in line with the selected state before anything is measured for
            ' drawing.
            ResizeOnSelect()
            Dim sf As New System.Drawing.StringFormat
            Select Case _TextAlign
                Case StringAlignment.Near
                    sf.Alignment = StringAlignment.Near
                Case StringAlignment.Far
                    sf.Alignment = StringAlignment.Far
                Case StringAlignment.Center
                    sf.Alignment = StringAlignment.Center
            End Select
            ' Selected: the hatched frame runs from the outer edge to a rectangle 7 px in, and
            ' text and a gray border sit inside it. For a width of 112, rf is 111 wide and the
            ' inner rectangle is 98 wide, starting at x = 7.
            If _selectedMode Then
                Dim rf As Rectangle = ClientRectangle
                rf.Width -= 1
                rf.Height -= 1
                Dim sz As Size = New Size(rf.Width - 13, rf.Height - 13)
                Dim pn As Point = New Point(rf.X + 7, rf.Y + 7)
                Dim dr As Rectangle = New Rectangle(pn, sz)

                ControlPaint.DrawSelectionFrame(e.Graphics, True, rf, dr, BackColor)

                DrawSizeBars(e.Graphics)
                Dim rct As RectangleF

                rct.X = 7
                rct.Y = 7
                rct.Width = Width - 14
                rct.Height = Height - 14

                e.Graphics.DrawString(Text, Font, Brushes.Black, rct, sf)
                e.Graphics.DrawRectangle(Pens.Gray, 7, 7, Width - 14, Height - 14)

            Else
                ' Unselected: the text uses the whole client area, with a gray border on the last
                ' pixel row and column.
                Dim rct As RectangleF

                rct.X = 0
                rct.Y = 0
                rct.Width = Width
                rct.Height = Height
                e.Graphics.DrawRectangle(Pens.Gray, 0, 0, Width - 1, Height - 1)
                e.Graphics.DrawString(Text, Font, Brushes.Black, rct, sf)
            End If
            sf.Dispose()
        End Sub
        ''' <summary>
        ''' Draws eight 6 x 6 handles in clockwise order starting at top-left: top-middle,
        ''' top-right, right-middle, bottom-right, bottom-middle, bottom-left, left-middle. Only one
        ''' coordinate changes at each step, and DetectSizeBar repeats the same sequence. Colours
        ''' are swapped for a field selected in a group.
        ''' </summary>
        Private Sub DrawSizeBars(ByVal g As Graphics)
            Dim rct As Rectangle
            Dim pn As Pen
            Dim brush As SolidBrush
            If _SelectedInGroup Then
                pn = New Pen(Color.White)
                brush = New SolidBrush(Color.Black)
            Else
                pn = New Pen(Color.Black)
                brush = New SolidBrush(Color.White)
            End If

            rct = New Rectangle(0, 0, 6, 6)
            g.FillRectangle(brush, rct)
            g.DrawRectangle(pn, rct)

            ' The Double division is rounded on assignment to Integer, so a width of 112 puts the
            ' middle handle at x = 53.
            rct.X = (Width - 6) / 2
            g.FillRectangle(brush, rct)
            g.DrawRectangle(pn, rct)


            ' Width - 7 keeps the outline inside the control, because DrawRectangle covers width +
            ' 1 pixels, here Width - 7 through Width - 1.
            rct.X = Width - 7
            g.FillRectangle(brush, rct)
            g.DrawRectangle(pn, rct)

            rct.Y = (Height - 6) / 2
            g.FillRectangle(brush, rct)
            g.DrawRectangle(pn, rct)

            rct.Y = Height - 7
            g.FillRectangle(brush, rct)
            g.DrawRectangle(pn, rct)

            rct.X = (Width - 6) / 2
            g.FillRectangle(brush, rct)
            g.DrawRectangle(pn, rct)

            rct.X = 0
            g.FillRectangle(brush, rct)
            g.DrawRectangle(pn, rct)

            rct.Y = (Height - 6) / 2
            g.FillRectangle(brush, rct)
            g.DrawRectangle(pn, rct)
            pn.Dispose()
            brush.Dispose()
        End Sub
        ''' <summary>
        ''' Does nothing during a resize, so the handle and cursor chosen at mouse down stay fixed
        ''' while dragging.
        ''' </summary>
        Private Sub CheckIfBarIsBelow(ByVal pt As Point)
            If _resizeMode Then Exit Sub
            Me.Cursor = DetectSizeBar(pt)
        End Sub
        ''' <summary>
        ''' Hit-tests the same positions in the same order as DrawSizeBars and returns the first
        ''' match. On very small fields where handles overlap, the earlier handle wins. It also
        ''' stores the matched handle in _currentSizeBar, or None when no handle is hit.
        ''' </summary>
        Private Function DetectSizeBar(ByVal pt As Point) As Cursor
            Dim rt As Rectangle = New Rectangle(0, 0, 6, 6)
            If rt.Contains(pt) Then
                _currentSizeBar = SizeBar.UpLeft
                Return Cursors.SizeNWSE
            End If
            rt.X = (Width - 6) / 2
            If rt.Contains(pt) Then
                _currentSizeBar = SizeBar.UpMiddle
                Return Cursors.SizeNS
            End If
            rt.X = Width - 7
            If rt.Contains(pt) Then
                _currentSizeBar = SizeBar.UpRight
                Return Cursors.SizeNESW
            End If
            rt.Y = (Height - 6) / 2
            If rt.Contains(pt) Then
                _currentSizeBar = SizeBar.RightMiddle
                Return Cursors.SizeWE
            End If
            rt.Y = Height - 7
            If rt.Contains(pt) Then
                _currentSizeBar = SizeBar.DownRight
                Return Cursors.SizeNWSE
            End If
            rt.X = (Width - 6) / 2
            If rt.Contains(pt) Then
                _currentSizeBar = SizeBar.DownMiddle
                Return Cursors.SizeNS
            End If
            rt.X = 0
            If rt.Contains(pt) Then
                _currentSizeBar = SizeBar.DownLeft
                Return Cursors.SizeNESW
            End If
            rt.Y = (Height - 6) / 2
            If rt.Contains(pt) Then
                _currentSizeBar = SizeBar.LeftMiddle
                Return Cursors.SizeWE
            End If
            _currentSizeBar = SizeBar.None
            Return Cursors.SizeAll
        End Function
        Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
            MyBase.OnMouseMove(e)
            ' Hover detection runs only on a selected field that is neither keyboard-moved nor
            ' being resized.
            If SelectedMode And _fieldMoved = False And _resizeMode = False Then
                CheckIfBarIsBelow(New Point(e.X, e.Y))
            End If
            If e.Button = MouseButtons.Left Then
                ' During a resize the parent receives the handle chosen at mouse down. Otherwise
                ' the move is forwarded, and tracing is allowed only after the pointer has left a
                ' 2 px box around the mouse-down point, because MovingField draws frames only
                ' while SuspendTrace is False.
                If _resizeMode Then
                    CType(Me.Parent, EditorSurface).SuspendTrace = False
                    CType(Me.Parent, EditorSurface).FieldResizeAction(e, _currentSizeBar, _resizeMode)
                Else
                    If (Math.Abs(e.X - _startPoint.X)) > 2 Or (Math.Abs(e.Y - _startPoint.Y)) > 2 Then
                        CType(Me.Parent, EditorSurface).SuspendTrace = False
                    End If
                    CType(Me.Parent, EditorSurface).MouseMoveAction(e)
                End If
            End If
        End Sub
        ''' <summary>
        ''' Traces where the field would land. For a selected field at screen (100, 100), size 112 x
        ''' 42, with start (20, 20) and pointer (50, 30), the inner rectangle (106, 106, 100, 30) is
        ''' offset by (30, 10) to (136, 116, 100, 30).
        ''' </summary>
        Public Sub MovingField(ByVal e As MouseEventArgs)
            _currentRect = MyBase.RectangleToScreen(ClientRectangle)
            _currentRect.Offset(6, 6)
            _currentRect.Width -= 12
            _currentRect.Height -= 12

            _currentRect.Offset(e.X - _startPoint.X, e.Y - _startPoint.Y)

            ' Once the rectangle leaves the parent entirely, the old frame is erased, _currentRect
            ' is emptied and the field is flagged as out of the parent.
            If Me.Parent.RectangleToScreen(Parent.ClientRectangle).IntersectsWith(_currentRect) = False Then
                ' Nothing for a Rectangle is its default value, so this tests whether a frame is
                ' currently on screen.
                If _lastRect.Equals(Nothing) = False Then
                    ControlPaint.DrawReversibleFrame(_lastRect, Me.BackColor, FrameStyle.Thick)
                    _lastRect = New Rectangle
                End If
                _currentRect = New Rectangle
                _outOfParent = True
            Else
                _outOfParent = False
                ' The old frame is erased before the new one is drawn so only one XOR frame is
                ' ever visible; while tracing is suspended, nothing is drawn and _lastRect keeps
                ' its value.
                If CType(Me.Parent, EditorSurface).SuspendTrace = False Then
                    If _lastRect.Equals(Nothing) = False Then
                        ControlPaint.DrawReversibleFrame(_lastRect, Me.BackColor, FrameStyle.Thick)
                    End If
                    ControlPaint.DrawReversibleFrame(_currentRect, Me.BackColor, FrameStyle.Thick)
                    _lastRect = _currentRect
                End If
            End If

        End Sub
        ''' <summary>
        ''' Arrow keys move the field 1 px at once instead of tracing a frame. SuspendTrace is set,
        ''' so MouseUpAction will not apply a traced move on top of this one.
        ''' </summary>
        Public Sub MovingField(ByVal e As KeyEventArgs)
            Select Case e.KeyCode
                Case Keys.Up
                    Top = Top - 1
                Case Keys.Down
                    Top = Top + 1
                Case Keys.Left
                    Left = Left - 1
                Case Keys.Right
                    Left = Left + 1
            End Select
            CType(Me.Parent, EditorSurface).SuspendTrace = True
            _fieldMoved = True
            _currentRect = MyBase.RectangleToScreen(ClientRectangle)
            _currentRect.Offset(6, 6)

        End Sub
		''' <summary>
		''' Builds the inner screen rectangle and moves only the edges that belong to the handle.
		''' Left and top handles shift X or Y by the delta and shrink the size by the same amount,
		''' while right and bottom handles grow the size. currentWidth and currentHeight still
		''' include the margin, so 12 is subtracted.
		''' </summary>
		Friend Sub ResizingField(ByVal e As MouseEventArgs)
			Dim dx As Integer = e.X - _startPoint.X
			Dim dy As Integer = e.Y - _startPoint.Y

			_currentRect = MyBase.RectangleToScreen(ClientRectangle)
			dim currentWidth as integer = _currentRect.Width
			dim currentHeight as integer = _currentRect.Height
			' Example for DownRight: outer size 112 x 42 with dx = 10 and dy = -5 gives an inner
			' size of 110 x 25, while the location stays at the inner origin.
			select case _currentSizeBar
				case SizeBar.UpLeft
					_currentRect.Location = MyBase.RectangleToScreen(ClientRectangle).Location

					_currentRect.Offset(6, 6)
					_currentRect.Width -= 12
					_currentRect.Height -= 12
					_currentRect.X += dx
					_currentRect.Y += dy
					' If the drag would make the width or height zero or negative, it is not
					' traced. The previous frame is XOR-erased and this step is dropped; with no
					' frame on screen, mouse up leaves the field as it is.
					If _currentRect.Width - dx > 0 And _currentRect.Height - dy > 0 Then
						_currentRect.Width = currentWidth - dx - 12
						_currentRect.Height = currentHeight - dy - 12
					Else
						If _lastRect.Equals(Nothing) = False Then
							ControlPaint.DrawReversibleFrame(_lastRect, Me.BackColor, FrameStyle.Thick)
							_lastRect = New Rectangle
						End If
						Exit Sub
					End If
				Case SizeBar.UpMiddle
					_currentRect.Location = MyBase.RectangleToScreen(ClientRectangle).Location
					_currentRect.Offset(6, 6)
					_currentRect.Width -= 12
					_currentRect.Height -= 12
					_currentRect.Y += dy
					If _currentRect.Height - dy > 0 Then
						_currentRect.Height = currentHeight - dy - 12
					Else
						If _lastRect.Equals(Nothing) = False Then
							ControlPaint.DrawReversibleFrame(_lastRect, Me.BackColor, FrameStyle.Thick)
							_lastRect = New Rectangle
						End If
						Exit Sub
					End If

			   Case SizeBar.UpRight
					_currentRect.Location = MyBase.RectangleToScreen(ClientRectangle).Location
					_currentRect.Offset(6, 6)
					_currentRect.Width -= 12
					_currentRect.Height -= 12
					_currentRect.Y += dy
					If _currentRect.Width + dx > 0 And _currentRect.Height - dy > 0 Then
						_currentRect.Width = currentWidth + dx - 12
						_currentRect.Height = currentHeight - dy - 12
					Else
						If _lastRect.Equals(Nothing) = False Then
							ControlPaint.DrawReversibleFrame(_lastRect, Me.BackColor, FrameStyle.Thick)
							_lastRect = New Rectangle
						End If
						Exit Sub
					End If
				Case SizeBar.RightMiddle
					_currentRect.Location = MyBase.RectangleToScreen(ClientRectangle).Location
					_currentRect.Offset(6, 6)
					_currentRect.Width -= 12
					_currentRect.Height -= 12
					' The test uses the already reduced inner width, so with an inner width of 100
					' a dx of -100 gives 0 and the step is dropped.
					If _currentRect.Width + dx > 0 Then
						_currentRect.Width = currentWidth + dx - 12
					Else
						If _lastRect.Equals(Nothing) = False Then
							ControlPaint.DrawReversibleFrame(_lastRect, Me.BackColor, FrameStyle.Thick)
							_lastRect = New Rectangle
						End If
						Exit Sub
					End If
				Case SizeBar.DownRight
					_currentRect.Location = MyBase.RectangleToScreen(ClientRectangle).Location
					_currentRect.Offset(6, 6)
					_currentRect.Width -= 12
					_currentRect.Height -= 12
					If _currentRect.Width + dx > 0 And _currentRect.Height + dy > 0 Then
						_currentRect.Width = currentWidth + dx - 12
						_currentRect.Height = currentHeight + dy - 12
					Else
						If _lastRect.Equals(Nothing) = False Then
							ControlPaint.DrawReversibleFrame(_lastRect, Me.BackColor, FrameStyle.Thick)
							_lastRect = New Rectangle
						End If
						Exit Sub
					End If
				Case SizeBar.DownMiddle
					_currentRect.Location = MyBase.RectangleToScreen(ClientRectangle).Location
					_currentRect.Offset(6, 6)
					_currentRect.Width -= 12
					_currentRect.Height -= 12
					If _currentRect.Height + dy > 0 Then
						_currentRect.Height = currentHeight + dy - 12
					Else
						If _lastRect.Equals(Nothing) = False Then
							ControlPaint.DrawReversibleFrame(_lastRect, Me.BackColor, FrameStyle.Thick)
							_lastRect = New Rectangle
						End If
						Exit Sub
					End If
				Case SizeBar.DownLeft
					_currentRect.Location = MyBase.RectangleToScreen(ClientRectangle).Location
					_currentRect.Offset(6, 6)
					_currentRect.Width -= 12
					_currentRect.Height -= 12
					_currentRect.X += dx
					If _currentRect.Width - dx > 0 And _currentRect.Height + dy > 0 Then
						_currentRect.Width = currentWidth - dx - 12
						_currentRect.Height = currentHeight + dy - 12
					Else
						If _lastRect.Equals(Nothing) = False Then
							ControlPaint.DrawReversibleFrame(_lastRect, Me.BackColor, FrameStyle.Thick)
							_lastRect = New Rectangle
						End If
						Exit Sub
					End If
				Case SizeBar.LeftMiddle
					_currentRect.Location = MyBase.RectangleToScreen(ClientRectangle).Location
					_currentRect.Offset(6, 6)
					_currentRect.Width -= 12
					_currentRect.Height -= 12
					_currentRect.X += dx
					If _currentRect.Width - dx > 0 Then
						_currentRect.Width = currentWidth - dx - 12
					Else
						If _lastRect.Equals(Nothing) = False Then
							ControlPaint.DrawReversibleFrame(_lastRect, Me.BackColor, FrameStyle.Thick)
							_lastRect = New Rectangle
						End If
						Exit Sub
					End If
			End Select
			' Shared end for every accepted step: erase the previous frame, draw the new one and
			' remember it for the next erase.
			If _lastRect.Equals(Nothing) = False Then
				ControlPaint.DrawReversibleFrame(_lastRect, Me.BackColor, FrameStyle.Thick)
			End If
			ControlPaint.DrawReversibleFrame(_currentRect, Me.BackColor, FrameStyle.Thick)
			_lastRect = _currentRect
		End Sub
        ''' <summary>
        ''' Changes the real bounds directly. Up extends the top edge by 1 px while the bottom stays
        ''' put, and Down pulls the top edge in. Left and Right move only the right edge. Shrinking
        ''' stops once the dimension is 5 px or less, and the values include the selection margin
        ''' when selected.
        ''' </summary>
        Friend Sub ResizingField(ByVal e As KeyEventArgs)
            Select Case e.KeyCode
                Case Keys.Up
                    Top = Top - 1
                    Height = Height + 1
                Case Keys.Down
                    If Height > 5 Then
                        Top = Top + 1
                        Height = Height - 1
                    End If
                Case Keys.Left
                    If Width > 5 Then
                        Width = Width - 1
                    End If
                Case Keys.Right
                    Width = Width + 1
            End Select
            CType(Me.Parent, EditorSurface).SuspendTrace = True
        End Sub
        ''' <summary>
        ''' Resize mode begins only on a selected field when a handle was under the pointer at the
        ''' last hover test; otherwise the press only starts a move from _startPoint.
        ''' </summary>
        Public Sub MouseDownAction(ByVal e As MouseEventArgs)
            _outOfParent = False
            _startPoint = New Point(e.X, e.Y)
            If _selectedMode Then
                If _currentSizeBar <> SizeBar.None Then
                    _resizeMode = True
                End If
                Return
            End If
        End Sub
        Public Sub MouseUpAction(ByVal isOut As Boolean)
            ' A resize is applied only from a frame on screen, the last valid trace.
            Dim traced As Boolean = Not _lastRect.IsEmpty
            ' The frame is erased before any bounds change, because XOR frames drawn on screen
            ' would not be removed by repainting the control.
            If _lastRect.Equals(Nothing) = False Then
                ControlPaint.DrawReversibleFrame(_lastRect, Me.BackColor, FrameStyle.Thick)
                _lastRect = New Rectangle
                Me.Invalidate()
            End If
            If isOut = False And _fieldMoved And CType(Me.Parent, EditorSurface).SuspendTrace = False Then
                ' Converts the traced screen rectangle back to parent client coordinates and
                ' subtracts 6 for the margin. With the parent client area at screen (50, 60) and
                ' the frame at (136, 116), the new Location is (80, 50).
                Location = New Point(_currentRect.Location.X - Me.Parent.RectangleToScreen(Parent.ClientRectangle).Location.X - 6, _currentRect.Location.Y - Me.Parent.RectangleToScreen(Parent.ClientRectangle).Location.Y - 6)
            ElseIf _resizeMode And traced Then
                Location = New Point(_currentRect.Location.X - Me.Parent.RectangleToScreen(Parent.ClientRectangle).Location.X - 6, _currentRect.Location.Y - Me.Parent.RectangleToScreen(Parent.ClientRectangle).Location.Y - 6)
                ' Adding 12 restores the handle margin around the traced inner size.
                Size = New Size(_currentRect.Width + 12, _currentRect.Height + 12)
            End If
        End Sub
        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            ' Shift-click adds an unselected field to the selection, and a plain click on an
            ' unselected field makes it the only selection. A click on an already selected field
            ' keeps the selection, so a group can be dragged together.
            If CType(Me.Parent, EditorSurface).ShiftDown And Me.SelectedMode = False Then
                CType(Me.Parent, EditorSurface).AddToSelection(Me)
            Else
                If Me.SelectedMode = False Then
                    CType(Me.Parent, EditorSurface).ClearSelection()
                    CType(Me.Parent, EditorSurface).AddToSelection(Me)
                End If
            End If
            CType(Me.Parent, EditorSurface).MouseDownAction(e)
            ' With more than one field selected, the clicked field becomes the group's reference
            ' field.
            If CType(Me.Parent, EditorSurface).SelectedFields.Count > 1 Then
                SelectedInGroup = True
            End If
            Me.BringToFront()
        End Sub
        Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
            MyBase.OnMouseUp(e)
            If _selectedMode = False Then
                SelectedInGroup = False
            End If
            ' _resizeMode is cleared only after the parent has handled mouse up, because
            ' MouseUpAction still checks it to decide whether to apply a traced resize.
            CType(Me.Parent, EditorSurface).MouseUpAction(e)
            _resizeMode = False
        End Sub
        Protected Overrides Sub OnEnter(ByVal e As EventArgs)
            MyBase.OnEnter(e)
        End Sub
        ''' <summary>
        ''' Called from both the SelectedMode setter and OnPaint; the two flags make each change
        ''' happen once. Selecting a 100 x 30 field at (20, 20) turns it into 112 x 42 at (14, 14),
        ''' and deselecting reverses this.
        ''' </summary>
        Private Sub ResizeOnSelect()
            If _selectedMode And _resizedUp = False Then
                ' The parent check allows SelectedMode to be set before the field is placed on a
                ' surface; setting SuspendTrace here keeps MovingField from drawing frames until
                ' the next qualifying move.
                If Parent IsNot Nothing Then
                    CType(Me.Parent, EditorSurface).SuspendTrace = True
                End If
                Location = New Point(Left - 6, Top - 6)
                Size = New Size(Width + 12, Height + 12)
                _resizedUp = True
                _resizedDown = False
            ElseIf _selectedMode = False And _resizedDown = False Then
                Location = New Point(Left + 6, Top + 6)
                Size = New Size(Width - 12, Height - 12)
                _resizedUp = False
                _resizedDown = True
            End If
        End Sub
        ''' <summary>
        ''' During a resize the handle is kept even when the pointer drags outside the control.
        ''' </summary>
        Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
            MyBase.OnMouseLeave(e)
            If _resizeMode = False Then
                Me.Cursor = Cursors.SizeAll
                _currentSizeBar = SizeBar.None
            End If
        End Sub
        ''' <summary>
        ''' Only arrow keys are handled: the empty cases continue past the Select, and every other
        ''' key returns. Shift+arrow resizes through the parent, and a plain arrow moves through it.
        ''' </summary>
        Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
            Select Case e.KeyCode
                Case Keys.Up
                Case Keys.Down
                Case Keys.Left
                Case Keys.Right
                Case Else
                    Exit Sub
            End Select
            If e.Shift Then
                CType(Me.Parent, EditorSurface).SuspendTrace = False
                CType(Me.Parent, EditorSurface).FieldResizeAction(e)
            Else
                CType(Me.Parent, EditorSurface).SuspendTrace = False
                CType(Me.Parent, EditorSurface).KeyMoveAction(e)
            End If
        End Sub
        Protected Overrides Function IsInputKey(ByVal keyData As Keys) As Boolean
            ' keyData includes modifier bits; Shift is taken off, so plain and Shift arrows match
            ' these cases. Returning True makes the arrows reach OnKeyDown instead of moving focus.
            Select Case keyData And Not Keys.Shift
                Case Keys.Up
                Case Keys.Down
                Case Keys.Left
                Case Keys.Right
                Case Else
                    Return MyBase.IsInputKey(keyData)
            End Select
            Return True
        End Function
        ''' <summary>
        ''' Empty and without a base call, so nothing the base class would do on a parent
        ''' back-colour change happens here.
        ''' </summary>
        Protected Overrides Sub OnParentBackColorChanged(ByVal e As System.EventArgs)
        End Sub
#End Region

#Region " Private Variables "

        Private tTip As ToolTip

#End Region
    End Class

    ''' <summary>
    ''' A CollectionBase list that accepts only PrintField. Add and Insert set SelectedMode True and
    ''' Remove sets it False, so joining or leaving the collection redraws the field with or without
    ''' handles.
    ''' </summary>
    Public Class SelectedFieldsCollection
        Inherits CollectionBase
        Public Sub New()
            MyBase.New()
        End Sub
        Default Public Property Item(ByVal index As Integer) As PrintField
            Get
                Return CType(Me.List(index), PrintField)
            End Get
            Set(ByVal Value As PrintField)
                Me.List(index) = Value
            End Set
        End Property
        ''' <summary>
        ''' SelectedMode is switched on before the list add, so InSelectedMode is raised and the
        ''' margin applied before the field is in the list; the index from the list is returned.
        ''' </summary>
        Public Function Add(ByVal value As PrintField) As Integer
            value.SelectedMode = True
            Return (List.Add(value))
        End Function
        Public Function IndexOf(ByVal value As PrintField) As Integer
            Return (List.IndexOf(value))
        End Function
        Public Sub Insert(ByVal index As Integer, ByVal value As PrintField)
            value.SelectedMode = True
            List.Insert(index, value)
        End Sub

        Public Sub Remove(ByVal value As PrintField)
            value.SelectedMode = False
            List.Remove(value)
        End Sub
        Public Function Contains(ByVal value As PrintField) As Boolean
            Return (List.Contains(value))
        End Function
        ''' <summary>
        ''' The type checks compare exact types with IsNot, so an instance of a class derived from
        ''' PrintField is rejected as well.
        ''' </summary>
        Protected Overrides Sub OnInsert(ByVal index As Integer, ByVal value As Object)
            If value.GetType IsNot GetType(PrintField) Then
                Throw New ArgumentException("value must be of type PrintField.", "value")
            End If
        End Sub
        Protected Overrides Sub OnRemove(ByVal index As Integer, ByVal value As Object)
            If value.GetType IsNot GetType(PrintField) Then
                Throw New ArgumentException("value must be of type PrintField.", "value")
            End If
        End Sub
        Protected Overrides Sub OnSet(ByVal index As Integer, ByVal oldValue As Object, ByVal newValue As Object)
            If newValue.GetType IsNot GetType(PrintField) Then
                Throw New ArgumentException("value must be of type PrintField.", "value")
            End If
        End Sub
        Protected Overrides Sub OnValidate(ByVal value As Object)
            If value.GetType IsNot GetType(PrintField) Then
                Throw New ArgumentException("value must be of type PrintField.")
            End If
        End Sub
        ''' <summary>
        ''' True as soon as any selected field's last drag left the parent; False for an empty
        ''' collection.
        ''' </summary>
        Friend Function IsOutOfParent() As Boolean
            For Each field As PrintField In List
                If field.OutOfParent Then Return True
            Next
            Return False
        End Function
    End Class
