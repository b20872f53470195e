''' <summary>
''' Draws a read-only grid column that shows an icon per cell instead of text. For every cell paint
''' it raises SetCellFormat with the row, the column index and the bound value, and the handler
''' chooses the icon by setting Ikona; leaving Ikona as Nothing draws only the background. The
''' current row is filled with the table's selection back colour and other rows with the supplied
''' background brush. The icon is centred horizontally, 2 pixels below the cell top. A FixedWidth
''' above zero pins the column width, because any later width change is reset to it.
''' </summary>
Public Class DataGridIconColumnStyle
	Inherits DataGridColumnStyle

	Public Class DataGridIconCellEventArgs
		Inherits EventArgs
		Private colNum As Integer
		Private rowNum As Integer
		Private currentCellValueVal As Object
		Private _Ikona As Icon
		Public Property Column() As Integer
			Get
				Return colNum
			End Get
			Set(ByVal Value As Integer)
				colNum = Value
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
		Public Property Ikona() As Icon
			Get
				Return _Ikona
			End Get
			Set(ByVal Value As Icon)
				_Ikona = Value
			End Set
		End Property
		Public ReadOnly Property CurrentCellValue() As Object
			Get
				Return currentCellValueVal
			End Get
		End Property

		Public Sub New(ByVal rowValue As Integer, ByVal col As Integer, ByVal cellValue As Object)
			rowNum = rowValue
			colNum = col
			currentCellValueVal = cellValue
		End Sub
	End Class
	Public Delegate Sub FormatIconCellEventHandler(ByVal sender As Object, ByVal e As DataGridIconCellEventArgs)
	Public Event SetCellFormat As FormatIconCellEventHandler

	Private _FixedWidth As Integer
	Public Property FixedWidth() As Integer
		Get
			Return _FixedWidth
		End Get
		Set(ByVal Value As Integer)
			_FixedWidth = Value
			Width = Value
		End Set
	End Property
	''' <summary>
	''' Abort, Commit and Edit do nothing, so the column never enters an editing state and Commit
	''' always reports success.
	''' </summary>
	Protected Overrides Sub Abort(ByVal rowNum As Integer)
	End Sub
	Protected Overrides Function Commit(ByVal dataSource As CurrencyManager, ByVal rowNum As Integer) As Boolean
		Return True
	End Function
	Protected Overrides Sub Edit(ByVal source As CurrencyManager, ByVal rowNum As Integer, ByVal bounds As System.Drawing.Rectangle, ByVal [readOnly] As Boolean, ByVal instantText As String, ByVal cellIsVisible As Boolean)
	End Sub
	Protected Overrides Function GetMinimumHeight() As Integer
		Return FontHeight + 2
	End Function
	Protected Overrides Function GetPreferredHeight(ByVal g As System.Drawing.Graphics, ByVal value As Object) As Integer
		Return FontHeight + 2
	End Function
	Protected Overrides Function GetPreferredSize(ByVal g As System.Drawing.Graphics, ByVal value As Object) As System.Drawing.Size
		Return New System.Drawing.Size(50, FontHeight + 2)
	End Function

	Protected Overrides Sub Paint(ByVal g As System.Drawing.Graphics, ByVal bounds As System.Drawing.Rectangle, ByVal source As CurrencyManager, ByVal rowNum As Integer)
		Paint(g, bounds, source, rowNum, False)
	End Sub
	''' <summary>
	''' The background brush is built from the table style's BackColor and disposed after painting.
	''' The Blue fore brush is not used by the full Paint overload.
	''' </summary>
	Protected Overrides Sub Paint(ByVal g As System.Drawing.Graphics, ByVal bounds As System.Drawing.Rectangle, ByVal source As CurrencyManager, ByVal rowNum As Integer, ByVal alignToRight As Boolean)
		Using Pozadina As New SolidBrush(Me.DataGridTableStyle.BackColor)
			Paint(g, bounds, source, rowNum, Pozadina, Brushes.Blue, alignToRight)
		End Using
	End Sub
	Private Sub DataGridIconColumnStyle_WidthChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.WidthChanged
		If _FixedWidth > 0 Then Width = _FixedWidth
	End Sub
	Protected Overrides Sub Paint(
	ByVal g As Graphics,
	 ByVal bounds As Rectangle,
	 ByVal source As CurrencyManager,
	 ByVal rowNum As Integer,
	 ByVal backBrush As Brush,
	 ByVal foreBrush As Brush,
	 ByVal alignToRight As Boolean)
		Dim e As DataGridIconCellEventArgs = Nothing
		Dim colNum As Integer
		' The column index is looked up on every paint, so handlers get the column's current
		' position in the collection.
		colNum = Me.DataGridTableStyle.GridColumnStyles.IndexOf(Me)
		e = New DataGridIconCellEventArgs(rowNum, colNum, Me.GetColumnValueAtRow(source, rowNum))
		RaiseEvent SetCellFormat(Me, e)
		If rowNum = Me.DataGridTableStyle.DataGrid.CurrentRowIndex Then
			Dim selectionBrush As SolidBrush =
			  New SolidBrush(Me.DataGridTableStyle.SelectionBackColor)
			g.FillRectangle(selectionBrush, bounds)
			selectionBrush.Dispose()
		Else
			g.FillRectangle(backBrush, bounds)
		End If
		If Not e.Ikona Is Nothing Then
			Dim rekt As System.Drawing.Rectangle
			rekt = New System.Drawing.Rectangle(bounds.X, bounds.Y, e.Ikona.Width, e.Ikona.Height)

			' Centring uses the column's Width rather than bounds.Width. For example, a 50-pixel
			' column with a 16-pixel icon gives (50 - 16) / 2 = 17, so the icon starts 17 pixels
			' right of the cell's left edge.
			rekt.X = rekt.X + (Me.Width - rekt.Width) / 2
			rekt.Y = rekt.Y + 2
			g.DrawIcon(e.Ikona, rekt)
		End If

	End Sub

End Class
