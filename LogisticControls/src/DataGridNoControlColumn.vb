' Provides a read-only text column that draws cell text itself instead of hosting an editing text
' box. Each paint first formats the bound value with the column's Format string; numbers and dates
' are formatted, and zeros are blanked when SakriNule is set. It then raises SetCellFormat so a
' handler can pick the font style and an alternate background, and finally draws the text
' vertically centred using a shared StringFormat. With AutoVisina set, GetMinimumHeight measures
' row text to return a wrapped height, tracking the row with a call counter.
Imports System
Imports System.Runtime.Interopservices
Imports System.Windows.Forms
Imports System.Drawing
Imports System.ComponentModel

Public Class DataGridNoControlColumn
	Inherits DataGridTextBoxColumn

	''' <summary>
	''' Paint reads only FontStyle, PaintAlternateColor and BackBrush back from these arguments
	''' after the event.
	''' </summary>
	Public Class DataGridFormatCellEventArgs
		Inherits EventArgs
		Private colNum As Integer
		Private rowNum As Integer
		Private fontVal As Font
		Private backBrushVal As Brush
		Private foreBrushVal As Brush
		Private fontDisposeVal As Boolean
		Private backBrushDisposeVal As Boolean
		Private foreBrushDisposeVal As Boolean
		Private useBaseClassDrawingVal As Boolean
		Private currentCellValueVal As Object
		Private _FontStyle As System.Drawing.FontStyle = FontStyle.Regular
		Private _PaintAlternateColor As Boolean

		Public Sub New(ByVal rowValue As Integer, ByVal col As Integer, ByVal cellValue As Object)
			rowNum = rowValue
			colNum = col
			fontVal = Nothing
			backBrushVal = Nothing
			foreBrushVal = Nothing
			fontDisposeVal = False
			backBrushDisposeVal = False
			foreBrushDisposeVal = False
			useBaseClassDrawingVal = True
			currentCellValueVal = cellValue
		End Sub
		Public Property Column() As Integer
			Get
				Return colNum
			End Get
			Set(ByVal Value As Integer)
				colNum = Value
			End Set
		End Property
		Public Property PaintAlternateColor() As Boolean
			Get
				Return _PaintAlternateColor
			End Get
			Set(ByVal Value As Boolean)
				_PaintAlternateColor = Value
			End Set
		End Property
		Public Property Row() As Integer
			Get
				Return rowNum
			End Get
			Set(ByVal Value As Integer)
				rowNum = Value
			End Set
		End Property
		Public Property TextFont() As Font
			Get
				Return fontVal
			End Get
			Set(ByVal Value As Font)
				fontVal = Value
			End Set
		End Property
		Public Property BackBrush() As Brush
			Get
				Return backBrushVal
			End Get
			Set(ByVal Value As Brush)
				backBrushVal = Value
			End Set
		End Property
		Public Property ForeBrush() As Brush
			Get
				Return foreBrushVal
			End Get
			Set(ByVal Value As Brush)
				foreBrushVal = Value
			End Set
		End Property
		Public Property TextFontDispose() As Boolean
			Get
				Return fontDisposeVal
			End Get
			Set(ByVal Value As Boolean)
				fontDisposeVal = Value
			End Set
		End Property
		Public Property BackBrushDispose() As Boolean
			Get
				Return backBrushDisposeVal
			End Get
			Set(ByVal Value As Boolean)
				backBrushDisposeVal = Value
			End Set
		End Property
		Public Property ForeBrushDispose() As Boolean
			Get
				Return foreBrushDisposeVal
			End Get
			Set(ByVal Value As Boolean)
				foreBrushDisposeVal = Value
			End Set
		End Property
		Public Property UseBaseClassDrawing() As Boolean
			Get
				Return useBaseClassDrawingVal
			End Get
			Set(ByVal Value As Boolean)
				useBaseClassDrawingVal = Value
			End Set
		End Property
		Public ReadOnly Property CurrentCellValue() As Object
			Get
				Return currentCellValueVal
			End Get
		End Property
		Public Property FontStyle() As System.Drawing.FontStyle
			Get
				Return _FontStyle
			End Get
			Set(ByVal Value As System.Drawing.FontStyle)
				_FontStyle = Value
			End Set
		End Property
	End Class
	Public Delegate Sub FormatCellEventHandler(ByVal sender As Object, ByVal e As DataGridFormatCellEventArgs)
	Public Event SetCellFormat As FormatCellEventHandler
	''' <summary>
	''' Reused by every Paint call. The Alignment setter keeps its horizontal alignment in step with
	''' the column's.
	''' </summary>
	Private frm As New System.Drawing.StringFormat
	Private _FixedWidth As Integer = 0
	Public Property FixedWidth() As Integer
		Get
			Return _FixedWidth
		End Get
		Set(ByVal Value As Integer)
			_FixedWidth = Value
			Width = Value
		End Set
	End Property
	Private _SakriNule As Boolean = False
	Public Property SakriNule() As Boolean
		Get
			Return _SakriNule
		End Get
		Set(ByVal Value As Boolean)
			_SakriNule = Value
		End Set
	End Property
	Private _AutoVisina As Boolean = False
	Public Property AutoVisina() As Boolean
		Get
			Return _AutoVisina
		End Get
		Set(ByVal Value As Boolean)
			_AutoVisina = Value
		End Set
	End Property
	''' <summary>
	''' Left maps to Near and Right to Far. Paint ignores the alignToRight argument it receives, so
	''' only this setting controls where the text is placed.
	''' </summary>
	Public Overrides Property Alignment() As HorizontalAlignment
		Get
			Return MyBase.Alignment
		End Get
		Set(ByVal Value As HorizontalAlignment)
			MyBase.Alignment = Value
			Select Case Value
				Case HorizontalAlignment.Center
					frm.Alignment = Drawing.StringAlignment.Center
				Case HorizontalAlignment.Left
					frm.Alignment = Drawing.StringAlignment.Near
				Case HorizontalAlignment.Right
					frm.Alignment = Drawing.StringAlignment.Far
			End Select
		End Set
	End Property
	Protected Overrides Sub Abort(ByVal rowNum As Integer)
	End Sub
	Protected Overrides Function Commit(ByVal dataSource As CurrencyManager, ByVal rowNum As Integer) As Boolean
		Return True
	End Function
	''' <summary>
	''' Row cursor for GetMinimumHeight. The Nth call measures row N-1, and after the call that
	''' measures the last row the counter wraps back to 0.
	''' </summary>
	Private currentIteration As Integer = 0
	Protected Overrides Function GetMinimumHeight() As Integer
		If _AutoVisina Then
			Dim dsource As CurrencyManager
			dsource = CType(MyBase.DataGridTableStyle.DataGrid.BindingContext(MyBase.DataGridTableStyle.DataGrid.DataSource, MyBase.DataGridTableStyle.DataGrid.DataMember), CurrencyManager)
			' An empty list falls back to the base minimum height without advancing the counter.
			If dsource Is Nothing Or dsource.Count = 0 Then Return MyBase.GetMinimumHeight

			Dim visina As Integer
			currentIteration += 1
			visina = MyBase.GetMinimumHeight
			' For example, with FontHeight 13, text 250 pixels wide in a 100-pixel column needs 3
			' lines, so the row asks for 3 * 13 + 6 + 1 = 46 pixels.
			visina = CalcStringHeight(MyBase.GetColumnValueAtRow(dsource, currentIteration - 1).ToString) + 1
			If currentIteration = dsource.Count Then currentIteration = 0
			Return visina
		Else
			' Without AutoVisina every row gets the font height plus 6, which is the same value
			' GetPreferredHeight returns.
			Return MyBase.FontHeight + 6
		End If

	End Function
	''' <summary>
	''' Created from the grid on the first height calculation and kept for all later measurements.
	''' </summary>
	Dim g As Graphics

	Private Function CalcStringHeight(ByVal s As String) As Integer
		If g Is Nothing Then g = MyBase.DataGridTableStyle.DataGrid.CreateGraphics
		Dim rowsNeeded As Integer = 1
		' The measured width is integer-divided by the column width and one line is added. Text
		' exactly as wide as the column, 100 \ 100 + 1, therefore still counts as 2 lines.
		rowsNeeded = CInt(g.MeasureString(s, MyBase.DataGridTableStyle.DataGrid.Font).Width() \ Me.Width + 1L)
		'for some strings it works only with CInt... Strange
		Return rowsNeeded * MyBase.FontHeight + 6
	End Function
	Protected Overrides Function GetPreferredHeight(ByVal g As System.Drawing.Graphics, ByVal value As Object) As Integer
		Return MyBase.FontHeight + 6
	End Function
	Protected Overrides Function GetPreferredSize(ByVal g As System.Drawing.Graphics, ByVal value As Object) As System.Drawing.Size
		Return New System.Drawing.Size(50, MyBase.FontHeight + 2)
	End Function
	Protected Overrides Sub Edit(ByVal source As CurrencyManager, ByVal rowNum As Integer, ByVal bounds As System.Drawing.Rectangle, ByVal [readOnly] As Boolean, ByVal instantText As String, ByVal cellIsVisible As Boolean)
	End Sub
	Protected Overrides Sub Paint(
	ByVal g As Graphics,
	 ByVal bounds As Rectangle,
	 ByVal source As CurrencyManager,
	 ByVal rowNum As Integer,
	 ByVal backBrush As Brush,
	 ByVal foreBrush As Brush,
	 ByVal alignToRight As Boolean)
		Dim e As DataGridFormatCellEventArgs = Nothing
		Dim colNum As Integer
		colNum = MyBase.DataGridTableStyle.GridColumnStyles.IndexOf(Me)
		e = New DataGridFormatCellEventArgs(rowNum, colNum, MyBase.GetColumnValueAtRow(source, rowNum))

		Dim val As String = MyBase.GetColumnValueAtRow(source, rowNum).ToString
		'formatiraj value ako je broj i ako je za format ako je sakrinule i ako je 0 onda je ""
		If Me.Format <> "" Then
			' Numbers are parsed to Double before formatting. With SakriNule, the formatted text
			' is parsed again, so a value that rounds to zero is blanked as well: 0.001 with
			' format N2 becomes 0.00 and then an empty string. Dates use the same Format string.
			If IsNumeric(val) Then
				val = CType(val, Double).ToString(Me.Format)
				If _SakriNule Then
					If CType(val, Double) = 0 Then val = ""
				End If
			ElseIf IsDate(val) Then
				val = CType(val, Date).ToString(Me.Format)
			End If
		End If

		' The handler receives the raw bound value and runs after the text is fixed. It can change
		' the font style and the background, but not the text that is drawn.
		RaiseEvent SetCellFormat(Me, e)

		' Any exception while building the font or drawing is swallowed, and the cell stays as far
		' as it had been drawn.
		Try
			Dim moveDownFloat As Single
			Dim moveDown As Integer
			Dim cellFont As System.Drawing.Font = New System.Drawing.Font(MyBase.DataGridTableStyle.DataGrid.Font, e.FontStyle)
			' The text is shifted down by half the gap between the preferred row height and the
			' font height, and the rectangle shrinks by the whole gap. For example,
			' PreferredRowHeight 22 and FontHeight 13 give 4.5, converted to 4, so the text box
			' starts 4 pixels down and loses 8 pixels of height.
			moveDownFloat = (MyBase.DataGridTableStyle.PreferredRowHeight - MyBase.FontHeight) / 2
			moveDown = CType(moveDownFloat, Integer)
			Dim rowRect As RectangleF
			rowRect = New RectangleF(bounds.X, bounds.Y, bounds.Width, bounds.Height)
			rowRect.Offset(0, moveDown)
			rowRect.Height = rowRect.Height - 2 * moveDown

			' The current row is filled with the selection back colour. The same brush, recoloured
			' to the selection fore colour, then draws the text.
			If rowNum = MyBase.DataGridTableStyle.DataGrid.CurrentRowIndex Then
				Dim selectionBrush As SolidBrush = New SolidBrush(MyBase.DataGridTableStyle.SelectionBackColor)
				g.FillRectangle(selectionBrush, bounds)
				selectionBrush.Color = MyBase.DataGridTableStyle.SelectionForeColor
				g.DrawString(val, cellFont, selectionBrush, rowRect, frm)
				selectionBrush.Dispose()
			Else
				' A handler that sets PaintAlternateColor must also set BackBrush. The other rows
				' use the brush passed in by the caller.
				If e.PaintAlternateColor Then
					g.FillRectangle(e.BackBrush, bounds)
				Else
					g.FillRectangle(backBrush, bounds)
				End If
				g.DrawString(val, cellFont, foreBrush, rowRect, frm)
			End If
		Catch
		Finally
			e = Nothing
		End Try
	End Sub
	''' <summary>
	''' When called without brushes, the cell gets a Red background and Blue text.
	''' </summary>
	Protected Overrides Sub Paint(ByVal g As System.Drawing.Graphics, ByVal bounds As System.Drawing.Rectangle, ByVal source As CurrencyManager, ByVal rowNum As Integer, ByVal alignToRight As Boolean)
		Paint(g, bounds, source, rowNum, Brushes.Red, Brushes.Blue, alignToRight)
	End Sub
	Protected Overrides Sub Paint(ByVal g As System.Drawing.Graphics, ByVal bounds As System.Drawing.Rectangle, ByVal source As CurrencyManager, ByVal rowNum As Integer)
		Paint(g, bounds, source, rowNum, False)
	End Sub
	''' <summary>
	''' Together with the FixedWidth setter this pins the width. Any resize is undone while
	''' _FixedWidth is above zero, and zero or less leaves the column free to resize.
	''' </summary>
	Private Sub DataGridNoControlColumn_WidthChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.WidthChanged
		If _FixedWidth > 0 Then MyBase.Width = _FixedWidth
	End Sub
End Class
