''' <summary>
''' Grid column style that edits cells through one shared DataGridTextBoxEx hosted on the grid, and
''' paints cells itself with optional numeric formatting. The grid calls Edit to place, fill and
''' focus the box over a cell. User typing then raises TextChanged, which sets isEditing and tells
''' the grid that editing began. Commit writes the text back only when isEditing is set, while Abort
''' drops it. BeginEdit is True only while Edit loads the text, so that load is not taken for user
''' input.
''' </summary>
Public Class DataGridTextBoxExColumn : Inherits DataGridColumnStyle
  Private WithEvents TekstBox As New DataGridTextBoxEx()
  Private _FixedWidth As Integer = 0
  Private isEditing As Boolean
  Private BeginEdit As Boolean
  ''' <summary>
  ''' StringFormat used to draw cell text. Its alignment follows the Alignment property.
  ''' </summary>
  Private frm As New Drawing.StringFormat
  ''' <summary>
  ''' Numeric format string used only when painting. Nothing or an empty string means the raw text
  ''' is shown.
  ''' </summary>
  Private _Format As String

  Public Property FixedWidth() As Integer
    Get
      Return Me._FixedWidth
    End Get
    Set(ByVal Value As Integer)
      Me._FixedWidth = Value
      ' Applies the width immediately. The WidthChanged handler keeps it there afterwards.
      Me.Width = Value
    End Set
  End Property

  Public Property TextBox() As DataGridTextBoxEx
    Get
      Return Me.TekstBox
    End Get
    Set(ByVal Value As DataGridTextBoxEx)
      Me.TekstBox = Value
    End Set
  End Property

  Public Sub New()
    Me.TekstBox.Visible = False
    Me.TekstBox.AutoSize = False
    Me.TekstBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
    ' Goes through the box's BackColor override, so Beige also becomes its restore colour.
    Me.TekstBox.BackColor = Color.Beige
  End Sub

  Protected Overrides Sub Abort(ByVal rowNum As Integer)
    ' Clearing the flag means a later Commit writes nothing, leaving the source value as it was.
    Me.isEditing = False
    RemoveHandler Me.TekstBox.TextChanged, AddressOf Me.TekstBoxTextChanged
    Invalidate()
  End Sub

  Protected Overrides Function Commit(ByVal dataSource As System.Windows.Forms.CurrencyManager, ByVal rowNum As Integer) As Boolean
    ' Hide the edit control.
    Me.TekstBox.Bounds = Rectangle.Empty
    ' Remove the TextChanged handler; Edit adds it again.
    RemoveHandler Me.TekstBox.TextChanged, AddressOf Me.TekstBoxTextChanged

    ' If no TextChanged has happened since Edit, nothing is written and the commit still succeeds.
    If Not (Me.isEditing) Then
      Return True
    End If

    Me.isEditing = False
    Try
      ' Save the user-modified text to the column value at the current row, and
      ' invalidate the control.
      SetColumnValueAtRow(dataSource, rowNum, Me.TekstBox.Text)

    Catch
    End Try

    ' A failed write is discarded and True is still returned, so the grid ends the edit with the
    ' old value in place.
    Invalidate()
    Return True

  End Function

  Protected Overrides Sub Edit(ByVal source As System.Windows.Forms.CurrencyManager, ByVal rowNum As Integer, ByVal bounds As System.Drawing.Rectangle, ByVal [readOnly] As Boolean, ByVal instantText As String, ByVal cellIsVisible As Boolean)
    Me.BeginEdit = True
    Try
      Try
        Dim text As String
        ' DBNull cells show NullText. Other values are converted to String by CType.
        If (GetColumnValueAtRow(source, rowNum) Is System.DBNull.Value) Then
          text = Me.NullText
        Else
          text = CType(GetColumnValueAtRow(source, rowNum), String)
        End If

        If cellIsVisible Then
          ' Insets the box one pixel on each side. Example: a cell at (10,40) of size 100x20 gives
          ' a box at (11,41) of size 98x18.
          Me.TekstBox.Bounds = New Rectangle(bounds.X + 1, bounds.Y + 1, bounds.Width - 2, bounds.Height - 2)
          Me.TekstBox.Text = text
          ' In a read-only column the box stays hidden, yet it still gets the text and takes
          ' focus.
          If Not MyBase.ReadOnly Then
            Me.TekstBox.Visible = True
          End If
          Me.TekstBox.Focus()
          Me.TekstBox.SelectAll()
          ' The grid calls Edit again without a Commit (on scrolling, for example), so the
          ' handler is removed first to keep just one.
          RemoveHandler Me.TekstBox.TextChanged, AddressOf Me.TekstBoxTextChanged
          AddHandler Me.TekstBox.TextChanged, AddressOf Me.TekstBoxTextChanged
        Else
          Me.TekstBox.Text = text
          Me.TekstBox.Visible = False
        End If
        Me.DataGridTableStyle.DataGrid.Invalidate(bounds)
      Catch ex As System.Exception
        ' The rethrown exception keeps only the message, not the original type or stack.
        Throw New Exception(ex.Message)
      End Try
    Finally
      ' Cleared even on error, so later typing counts as an edit again.
      Me.BeginEdit = False
    End Try

  End Sub

  Protected Overrides Function GetMinimumHeight() As Integer
    ' The extra 2 matches the two pixels removed by the one-pixel inset in Edit.
    Return Me.TekstBox.PreferredHeight + 2
  End Function

  Protected Overrides Function GetPreferredHeight(ByVal g As System.Drawing.Graphics, ByVal value As Object) As Integer
    Return Me.TekstBox.PreferredHeight + 2
  End Function

  Protected Overrides Function GetPreferredSize(ByVal g As System.Drawing.Graphics, ByVal value As Object) As System.Drawing.Size
    ' The preferred width is fixed at 100 whatever the value.
    Return New Size(100, Me.TekstBox.PreferredHeight + 2)
  End Function

  Protected Overrides Sub Paint(ByVal g As System.Drawing.Graphics, ByVal bounds As System.Drawing.Rectangle, ByVal source As System.Windows.Forms.CurrencyManager, ByVal rowNum As Integer)
    Me.Paint(g, bounds, source, rowNum, False)
  End Sub

  Protected Overrides Sub Paint(ByVal g As System.Drawing.Graphics, ByVal bounds As System.Drawing.Rectangle, ByVal source As System.Windows.Forms.CurrencyManager, ByVal rowNum As Integer, ByVal alignToRight As Boolean)
    ' Callers that pass no brushes get a red background and blue text.
    Me.Paint(g, bounds, source, rowNum, Brushes.Red, Brushes.Blue, alignToRight)
  End Sub

  Protected Overrides Sub Paint(ByVal g As System.Drawing.Graphics, ByVal bounds As System.Drawing.Rectangle, ByVal source As System.Windows.Forms.CurrencyManager, ByVal rowNum As Integer, ByVal backBrush As System.Drawing.Brush, ByVal foreBrush As System.Drawing.Brush, ByVal alignToRight As Boolean)

    Dim text As String
    If (GetColumnValueAtRow(source, rowNum) Is System.DBNull.Value) Then
      text = Me.NullText
    Else
      text = CType(GetColumnValueAtRow(source, rowNum), String)
    End If
    Dim rect As Rectangle = bounds
    Dim rect1 As RectangleF
    g.FillRectangle(backBrush, rect)
    ' Text is drawn two pixels below the cell top.
    rect.Offset(0, 2)
    rect.Height -= 2
    'Ovdie rabote so formatot
    If (IsNumeric(text) And Me._Format <> "") Then
      Try
        ' Runs only when the text is numeric and Format is set. VB treats Nothing as "", so a null
        ' Format skips it. Example: Format "N2" turns "1234.5" into "1,234.50" under en-US. A
        ' failed conversion keeps the raw text.
        text = CDbl(text).ToString(Me._Format)
      Catch exp As Exception

      End Try
    End If


    ' The current row is filled with the table style's selection colour, covering the backBrush
    ' fill.
    If rowNum = Me.DataGridTableStyle.DataGrid.CurrentRowIndex Then
      Dim b As SolidBrush = New SolidBrush(Me.DataGridTableStyle.SelectionBackColor)
      g.FillRectangle(b, bounds)
    Else
      g.FillRectangle(backBrush, bounds)
    End If

    rect1.X = rect.X
    rect1.Y = rect.Y
    rect1.Width = rect.Width
    ' The layout height is one font line plus 2, so only about one line of text shows.
    rect1.Height = Me.FontHeight + 2

    g.DrawString(text, Me.DataGridTableStyle.DataGrid.Font, foreBrush, rect1, frm)
  End Sub

  Protected Overrides Sub SetDataGridInColumn(ByVal value As System.Windows.Forms.DataGrid)
    MyBase.SetDataGridInColumn(value)

    ' Moves the shared box out of any previous grid before adding it to the new one, so it has a
    ' single parent.
    If Not (Me.TekstBox.Parent Is Nothing) Then
      Me.TekstBox.Parent.Controls.Remove(Me.TekstBox)
    End If

    If Not (value Is Nothing) Then
      value.Controls.Add(Me.TekstBox)
    End If

  End Sub

    Private Sub TekstBoxTextChanged(ByVal sender As Object, ByVal e As System.EventArgs)
    ' Make sure the column knows that its contents are being edited.
        If (Me.BeginEdit) Then
            ' Text set by Edit returns here without marking the column as edited.
            Return
        End If

        Me.isEditing = True
        ' Tells the grid the cell is being edited, so it will later call Commit or Abort.
        MyBase.ColumnStartedEditing(Me.TekstBox)
    End Sub

  Public Overrides Property Alignment() As System.Windows.Forms.HorizontalAlignment
    Get
      Return MyBase.Alignment
    End Get
    Set(ByVal Value As System.Windows.Forms.HorizontalAlignment)
      MyBase.Alignment = Value
      ' Keeps the editor aligned the same way as the painted text.
      Me.TekstBox.TextAlign = Value
      Select Case Value
        Case HorizontalAlignment.Center
          Me.frm.Alignment = System.Drawing.StringAlignment.Center
        Case HorizontalAlignment.Left
          Me.frm.Alignment = System.Drawing.StringAlignment.Near
        Case HorizontalAlignment.Right
          Me.frm.Alignment = System.Drawing.StringAlignment.Far
      End Select
    End Set
  End Property

  Public Overrides Property [ReadOnly]() As Boolean
    Get
      Return MyBase.ReadOnly
    End Get
    Set(ByVal Value As Boolean)
      ' Hides any open editor whenever the read-only state changes.
      Me.TekstBox.Visible = False
      Me.TekstBox.ReadOnly = Value
      MyBase.ReadOnly = Value
    End Set
  End Property

  Public Property Format() As String
    Get
      Return Me._Format
    End Get
    Set(ByVal Value As String)
      Me._Format = Value
    End Set
  End Property

  Private Sub DataGridTextBoxExColumn_WidthChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.WidthChanged
    ' Any resize, by the user or by code, snaps back while FixedWidth is positive. A value of 0
    ' lets the width vary.
    If Me._FixedWidth > 0 Then Me.Width = Me._FixedWidth
  End Sub
End Class
