' Provides a masked text box that a DataGridView can host as a cell's editing control. It filters
' typed characters down to a numeric set and reports edits back to the grid. The grid supplies the
' hosting DataGridView, the row index and the cell style through the interface members.
' OnTextChanged then flags the control as changed and marks the current cell dirty, and that flag
' also decides whether Page Up and Page Down stay in the control. The formatted value handed back
' to the grid is the raw Text, with no parsing.
Imports System
Imports System.Windows.Forms
Public Class MaskedTextBoxEditingControl
    Inherits System.Windows.Forms.MaskedTextBox
    Implements System.Windows.Forms.IDataGridViewEditingControl
    ''' <summary>
    ''' Hosting grid; OnTextChanged calls into it, so it has to be assigned before any text change
    ''' happens.
    ''' </summary>
    Private dataGridViewControl As System.Windows.Forms.DataGridView
    ''' <summary>
    ''' Set on each text change, read by EditingControlWantsInputKey for Page Up and Page Down, and
    ''' exposed through EditingControlValueChanged.
    ''' </summary>
    Private valueIsChanged As Boolean = False
    Private rowIndexNum As Integer

    ' Constructor
    Public Sub New()
        ' The mask is cleared on construction, so any mask has to be assigned after the control is
        ' created.
        Me.Mask = ""
    End Sub

    Protected Overrides Sub OnTextChanged(ByVal eventargs As EventArgs)
        ' Notify the DataGridView that the contents of the cell
        ' have changed.
        MyBase.OnTextChanged(eventargs)
        valueIsChanged = True
        ' Every text change marks the current cell dirty, including one made by setting
        ' EditingControlFormattedValue.
        EditingControlDataGridView.NotifyCurrentCellDirty(True)
    End Sub

    Public Property EditingControlFormattedValue() As Object Implements _
        IDataGridViewEditingControl.EditingControlFormattedValue
        Get
            Return Me.Text
        End Get
        Set(ByVal value As Object)
            ' Values that are not strings are ignored, and the current text is left unchanged.
            If TypeOf value Is String Then
                Me.Text = CStr(value)
            End If
        End Set
    End Property

    ' Implements the IDataGridViewEditingControl.GetEditingControlFormattedValue 
    ' method.
    Public Function GetEditingControlFormattedValue(ByVal context As  _
        DataGridViewDataErrorContexts) _
        As Object Implements  _
        IDataGridViewEditingControl.GetEditingControlFormattedValue
        ' The context is not consulted: the text goes back exactly as typed, and any conversion to
        ' the cell's value type happens outside this control.
        Return Me.Text
    End Function

    Public Sub ApplyCellStyleToEditingControl(ByVal dataGridViewCellStyle As  _
        System.Windows.Forms.DataGridViewCellStyle) Implements  _
        System.Windows.Forms.IDataGridViewEditingControl.ApplyCellStyleToEditingControl
        Me.Font = dataGridViewCellStyle.Font
        Me.ForeColor = dataGridViewCellStyle.ForeColor
        Me.BackColor = dataGridViewCellStyle.BackColor
        ' Only the font, the colours and the horizontal alignment are copied from the cell style;
        ' translateAlignment drops the vertical part.
        Me.TextAlign = translateAlignment(dataGridViewCellStyle.Alignment)

    End Sub

    Public Property EditingControlRowIndex() As Integer Implements  _
        IDataGridViewEditingControl.EditingControlRowIndex
        Get
            Return rowIndexNum
        End Get
        Set(ByVal value As Integer)
            rowIndexNum = value
        End Set
    End Property


    Public Function EditingControlWantsInputKey(ByVal key As  _
        System.Windows.Forms.Keys, ByVal dataGridViewWantsInputKey As  _
        Boolean) As Boolean Implements  _
        System.Windows.Forms.IDataGridViewEditingControl.EditingControlWantsInputKey
        ' Masking with Keys.KeyCode strips the modifier bits, so Shift+Right is treated like
        ' Right. A True result keeps the key in this control, and each case that does not return
        ' falls through to the last line.
        Select Case key And Keys.KeyCode
            Case Keys.Right
                ' Right stays in the control unless the caret is at the end with nothing selected.
                ' For the text "123" with the caret at 3 and no selection, the grid's wish decides
                ' instead.
                If (Not ((Me.SelectionLength = 0 And Me.SelectionStart = Me.Text.Length))) Then Return True

            Case Keys.Left
                ' Left mirrors Right and is released only when the caret is at position 0 with no
                ' selection.
                If (Not ((Me.SelectionLength = 0 And Me.SelectionStart = 0))) Then Return True

            Case Keys.Home, Keys.End
                ' Home and End are kept unless the whole text is already selected.
                If Not Me.SelectionLength = Me.Text.Length Then
                    Return True
                End If

            Case Keys.Prior, Keys.Next
                ' Page Up and Page Down are kept only after an edit has set valueIsChanged.
                If Me.valueIsChanged Then Return True

            Case Keys.Delete
                ' Delete is kept while there is a selection or a character after the caret.
                If Me.SelectionLength > 0 Or Me.SelectionStart < Me.Text.Length Then Return True

            ' Up has no rule of its own and, like any unlisted key, reaches the last line.
            Case Keys.Up

        End Select
        Return Not dataGridViewWantsInputKey
    End Function

    Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
        ' NumericTextBox Stuff to make sure that numbers, "-", ","
        ' backspace & delete are entered!
        Dim keyChar As Integer
        ' The accepted codes match those listed in NumericTextBoxEditingControl.OnKeyPress, except
        ' for 3, 22 and 24.
        keyChar = Asc(e.KeyChar)
        Select Case keyChar
            Case 48 To 57, 8, 13
            Case 45
                ' InStr returns 0 when the text has no minus, so a second minus is refused; the
                ' position of the minus is not checked.
                If InStr(Me.Text, "-") Then
                    keyChar = 0
                End If
            Case 46, 44
                ' Or combines the InStr positions bitwise, so the test is true when either
                ' separator is already present or the text is blank. For "12" a comma passes, for
                ' "12,5" a period is refused, and for empty text both are refused.
                If InStr(Me.Text, ".") Or InStr(Me.Text, ",") _
                Or Me.Text.Trim = "" Then
                    keyChar = 0
                End If
            Case Else
                keyChar = 0
        End Select

        ' Zero marks a refused character, and Handled stops the text box from inserting it.
        If keyChar = 0 Then
            e.Handled = True
        Else
            e.Handled = False
        End If
    End Sub

    ''' <summary>
    ''' selectAll is not used, so the selection and the caret stay as they are when editing starts.
    ''' </summary>
    Public Sub PrepareEditingControlForEdit(ByVal selectAll As Boolean _
        ) Implements IDataGridViewEditingControl.PrepareEditingControlForEdit


    End Sub

    Public ReadOnly Property RepositionEditingControlOnValueChange() As  _
        Boolean Implements  _
        System.Windows.Forms.IDataGridViewEditingControl.RepositionEditingControlOnValueChange
        Get
            Return False
        End Get
    End Property

    Public Property EditingControlDataGridView() As System.Windows.Forms.DataGridView _
        Implements System.Windows.Forms.IDataGridViewEditingControl.EditingControlDataGridView
        Get
            Return dataGridViewControl
        End Get
        Set(ByVal value As System.Windows.Forms.DataGridView)
            dataGridViewControl = value
        End Set
    End Property
    'This routine translates a DataGridViewContentAlignment to a HorizontalAlignment
    Private Function translateAlignment(ByVal align As  _
        DataGridViewContentAlignment) As HorizontalAlignment
        ' Each of the nine cell alignments maps by its column to left, centre or right; any other
        ' value throws ArgumentException.
        Select Case align
            Case DataGridViewContentAlignment.BottomLeft, _
            DataGridViewContentAlignment.MiddleLeft, _
            DataGridViewContentAlignment.TopLeft
                Return HorizontalAlignment.Left
            Case DataGridViewContentAlignment.BottomCenter, _
            DataGridViewContentAlignment.MiddleCenter, _
            DataGridViewContentAlignment.TopCenter
                Return HorizontalAlignment.Center
            Case DataGridViewContentAlignment.BottomRight, _
            DataGridViewContentAlignment.MiddleRight, _
            DataGridViewContentAlignment.TopRight
                Return HorizontalAlignment.Right
            Case Else
                'this will never happen, but it's needed to avoid a 
                'compiler warning that "not all code paths return a value".
                Throw New ArgumentException("Error: Invalid Content Alignment!")
        End Select
    End Function
    Public Property EditingControlValueChanged() As Boolean Implements _
        IDataGridViewEditingControl.EditingControlValueChanged
        Get
            Return valueIsChanged
        End Get
        Set(ByVal value As Boolean)
            valueIsChanged = value
        End Set
    End Property
    Public ReadOnly Property EditingPanelCursor() As System.Windows.Forms.Cursor _
        Implements System.Windows.Forms.IDataGridViewEditingControl.EditingPanelCursor


        Get
            Return MyBase.Cursor
        End Get

    End Property
End Class
