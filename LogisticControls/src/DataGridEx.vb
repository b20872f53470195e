' Extends the WinForms DataGrid with three behaviours. A double-click on a cell raises
' ItemActivated with that cell's row and column instead of the base double-click handling.
' Hovering over text wider than its column shows the full text in a tooltip. A right-click moves
' the current row to the row under the pointer.
Imports System
Imports System.Runtime.Interopservices
Imports System.Windows.Forms
Imports System.Drawing
Public Class DataGridEx
	Inherits DataGrid
	Public Delegate Sub MyKeyPressed(ByVal sender As Object, ByVal e As Keys)
	Public Event KeyPressed As MyKeyPressed
	Public Delegate Sub MyItemActivated(ByVal sender As Object, ByVal e As ItemActivatedEventArgs)
	Public Event ItemActivated As MyItemActivated

	Dim ttip As ToolTip
	Public Sub New()
		If ttip Is Nothing Then ttip = New ToolTip
	End Sub

	Private prethodnaKolona, prethodniRed As Integer
	Protected Overrides Sub OnDoubleClick(ByVal e As EventArgs)
		Dim Xpos, Ypos As Integer
		' MousePosition is in screen coordinates, so the client area's screen origin is subtracted
		' to get the point HitTest expects. A Row or Column of -1 means the pointer is outside any
		' cell.
		Xpos = MousePosition.X - RectangleToScreen(ClientRectangle).Left
		Ypos = MousePosition.Y - RectangleToScreen(ClientRectangle).Top
		If Not (Me.HitTest(Xpos, Ypos).Column = -1) And Not (Me.HitTest(Xpos, Ypos).Row = -1) Then
			Dim e1 As New ItemActivatedEventArgs(Me.HitTest(Xpos, Ypos).Row, Me.HitTest(Xpos, Ypos).Column)
			RaiseEvent ItemActivated(Me, e1)
		Else
			MyBase.OnDoubleClick(e)
		End If
	End Sub
	Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
		MyBase.OnMouseMove(e)
		Dim hti As Windows.Forms.DataGrid.HitTestInfo = Me.HitTest(New System.Drawing.Point(e.X, e.Y))
		Try
			Dim sirina As Single
			Using g As Graphics = Me.CreateGraphics
				sirina = g.MeasureString(Me(hti.Row, hti.Column), Me.Font).Width()
			End Using
			' Only the first table style's column widths are compared. The remembered cell lets
			' repeated moves inside one cell skip resetting the tooltip while it is active.
			If sirina > Me.TableStyles(0).GridColumnStyles(hti.Column).Width Then
				If ttip.Active Then
					If prethodnaKolona = hti.Column And prethodniRed = hti.Row Then Exit Sub
				End If
				ttip.SetToolTip(Me, Me(hti.Row, hti.Column).ToString)
				ttip.AutoPopDelay = 30000
				ttip.Active = True
				prethodniRed = hti.Row
				prethodnaKolona = hti.Column
			Else
				ttip.Active = False
			End If

		Catch ex As Exception
			prethodniRed = 0
			prethodnaKolona = 0
			ttip.Active = False
		End Try
	End Sub
	Protected Overrides Function ProcessKeyEventArgs(ByRef m As System.Windows.Forms.Message) As Boolean
		' Messages with code 256 skip the base key processing, and False is returned for every
		' message.
		If m.Msg <> 256 Then
			MyBase.ProcessKeyEventArgs(m)
		End If
		Return False
	End Function
	Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
		MyBase.OnMouseDown(e)
		If e.Button = Windows.Forms.MouseButtons.Right Then
			Dim hti As Windows.Forms.DataGrid.HitTestInfo = Me.HitTest(New System.Drawing.Point(e.X, e.Y))
			' A right-click on a header or an empty area gives Row -1, which leaves the current
			' row unchanged.
			If hti.Row >= 0 Then
				Me.CurrentRowIndex = hti.Row
			End If
		End If
	End Sub
End Class

Public Class ItemActivatedEventArgs
	Inherits System.EventArgs
	Private _RowIndex, _ColumnIndex As Integer
	Public Sub New(ByVal Rndx As Integer, ByVal Cndx As Integer)
		_RowIndex = Rndx
		_ColumnIndex = Cndx
	End Sub
	Public ReadOnly Property RowIndex() As Integer
		Get
			Return _RowIndex
		End Get
	End Property
	Public ReadOnly Property ColumnIndex() As Integer
		Get
			Return _ColumnIndex
		End Get
	End Property

End Class
