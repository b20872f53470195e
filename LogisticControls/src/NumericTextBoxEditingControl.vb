' Supplies the plain text box that NumericTextBoxCell uses as its editing control, restricting
' input to digits, one minus sign and one decimal separator. ProcessKeyEventArgs filters key
' messages first: it swallows character message 258 for Enter and for code 27, and it rewrites a
' typed period into the current culture's decimal separator. The KeyPress that results then passes
' through the character filter in OnKeyPress. Text changes set the changed flag and mark the
' grid's current cell dirty, and the raw Text is what the grid gets back.
Imports System
Imports System.Globalization
Imports System.Threading
Imports System.Windows.Forms


Public Class NumericTextBoxEditingControl
    Inherits System.Windows.Forms.TextBox
    Implements System.Windows.Forms.IDataGridViewEditingControl

    ''' <summary>
    ''' Hosting grid; OnTextChanged calls into it, so it must be set before any text change.
    ''' </summary>
    Private dataGridViewControl As System.Windows.Forms.DataGridView
    Private valueIsChanged As Boolean = False
    Private rowIndexNum As Integer

    Public Sub New()
    End Sub

    Protected Overrides Sub OnTextChanged(ByVal eventargs As EventArgs)
        ' Notify the DataGridView that the contents of the cell
        ' have changed.
        MyBase.OnTextChanged(eventargs)
        valueIsChanged = True
        ' Every text change, including one from setting EditingControlFormattedValue, marks the
        ' current cell dirty.
        EditingControlDataGridView.NotifyCurrentCellDirty(True)
    End Sub

    Public Property EditingControlFormattedValue() As Object Implements _
        IDataGridViewEditingControl.EditingControlFormattedValue
        Get
            Return Me.Text
        End Get
        Set(ByVal value As Object)
            ' Non-string values are ignored and leave the text as it was.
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
        ' The context is not consulted; the grid receives the text exactly as typed.
        Return Me.Text
    End Function

    Public Sub ApplyCellStyleToEditingControl(ByVal dataGridViewCellStyle As  _
        System.Windows.Forms.DataGridViewCellStyle) Implements  _
        System.Windows.Forms.IDataGridViewEditingControl.ApplyCellStyleToEditingControl
        Me.Font = dataGridViewCellStyle.Font
        Me.ForeColor = dataGridViewCellStyle.ForeColor
        Me.BackColor = dataGridViewCellStyle.BackColor
        ' Font, colours and horizontal alignment come from the cell style; the vertical alignment
        ' is dropped.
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

    Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
        ' NumericTextBox Stuff to make sure that numbers, "-", ","
        ' backspace & delete are entered!
        Dim keyChar As Integer
        ' Character codes: 48 to 57 are digits, 8 is backspace, 13 is Enter, 3, 22 and 24 are
        ' Ctrl+C, Ctrl+V and Ctrl+X, 45 is minus, 46 is the period and 44 is the comma.
        keyChar = Asc(e.KeyChar)
        Select Case keyChar
            ' Unlike MaskedTextBoxEditingControl, this filter also lets the clipboard control
            ' characters through.
            Case 48 To 57, 8, 13, 3, 22, 24
            Case 45
                ' InStr returns 0 when no minus is present, so only the first minus is accepted,
                ' at any position.
                If InStr(Me.Text, "-") Then
                    keyChar = 0
                End If
            Case 46, 44
                ' Or combines the InStr positions bitwise, so a separator is refused once a period
                ' or comma exists or the text is blank. For "3" a comma is accepted, for "3.1" a
                ' second separator is refused, and an empty box refuses both.
                If InStr(Me.Text, ".") Or InStr(Me.Text, ",") _
                Or Me.Text.Trim = "" Then
                    keyChar = 0
                End If
            Case Else
                keyChar = 0
        End Select

        ' Zero marks a refused character, and Handled stops it from being inserted.
        If keyChar = 0 Then
            e.Handled = True
        Else
            e.Handled = False
        End If
        ' The base call still raises the KeyPress event, with Handled already set.
        MyBase.OnKeyPress(e)
    End Sub
    Protected Overrides Function ProcessKeyEventArgs(ByRef m As Message) As Boolean
        ' In a single-line box, Enter arriving as message 258 is consumed and no character is
        ' processed for it. A multiline box, or any other message carrying 13, goes to the base.
        If m.WParam.Equals(New System.IntPtr(13)) Then
            If Not Multiline And m.Msg = 258 Then
                Return True
            Else
                Return MyBase.ProcessKeyEventArgs(m)
            End If
        ElseIf m.WParam.Equals(New System.IntPtr(27)) Then
            ' For WParam 27, only message 258 is consumed; any other message reaches the base
            ' handling.
            If m.Msg = 258 Then
                Return True
            Else
                Return MyBase.ProcessKeyEventArgs(m)
            End If
        Else
            Try
                Dim culture As CultureInfo = Thread.CurrentThread.CurrentCulture
                ' A period arriving as message 258 is rewritten to the first character of the
                ' culture's decimal separator before the base turns it into a KeyPress. Under a
                ' culture using ",", a typed "." reaches OnKeyPress as ",", and OnKeyPress then
                ' refuses any separator other than a period or comma.
                If m.WParam.Equals(New System.IntPtr(46)) And m.Msg = 258 Then
                    Dim separator As Char() = culture.NumberFormat.NumberDecimalSeparator.ToCharArray
                    m.WParam = New System.IntPtr(Asc(separator(0)))
                End If
                Return MyBase.ProcessKeyEventArgs(m)
            Catch ex As Exception
                ' If reading the culture or its separator throws, the message is passed on as it
                ' stands.
                Return MyBase.ProcessKeyEventArgs(m)
            End Try
        End If

    End Function


    Public Function EditingControlWantsInputKey(ByVal key As  _
        System.Windows.Forms.Keys, ByVal dataGridViewWantsInputKey As  _
        Boolean) As Boolean Implements  _
        System.Windows.Forms.IDataGridViewEditingControl.EditingControlWantsInputKey

        ' Returning False for every key leaves keys such as the arrows to the grid, which
        ' processes them instead of the text box moving the caret.
        Return False
    End Function

    ''' <summary>
    ''' selectAll is ignored; the selection and caret stay as they are when editing begins.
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
        ' The nine cell alignments map by column to left, centre or right; anything else throws.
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
