' Defines a grid text cell whose edits are made in a NumericTextBoxEditingControl, the type that
' EditType hands the grid so it can create that control.
Imports System
Imports System.Windows.Forms

Public Class NumericTextBoxCell
    Inherits System.Windows.Forms.DataGridViewTextBoxCell

    ' Constructor
    Public Sub New()
    End Sub
    ' transfer NewValue to EditingControl
    Public Overrides Sub InitializeEditingControl(ByVal rowIndex As Integer, _
        ByVal initialFormattedValue As Object, _
        ByVal dataGridViewCellStyle As  _
        System.Windows.Forms.DataGridViewCellStyle)
        ' Initialization is left entirely to the base text box cell; nothing is added before or
        ' after it.
        MyBase.InitializeEditingControl(rowIndex, initialFormattedValue, _
            dataGridViewCellStyle)

    End Sub

    ' Editing Control Type 
    Public Overrides ReadOnly Property EditType() As System.Type
        Get
            ' Return the type of the editing contol that NumericTextBoxCell uses.
            Return GetType(NumericTextBoxEditingControl)
        End Get
    End Property
    ''' <summary>
    ''' Only DataGridViewTriState.True gives True; NotSet and False both give False.
    ''' </summary>
    Protected Shared Function BoolFromTri(ByVal tri As  _
    System.Windows.Forms.DataGridViewTriState) As Boolean
        Return tri = System.Windows.Forms.DataGridViewTriState.True
    End Function
End Class
