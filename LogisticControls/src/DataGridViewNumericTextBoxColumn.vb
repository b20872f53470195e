''' <summary>
''' Cells are created from NumericTextBoxCell.
''' </summary>
Public Class DataGridViewNumericTextBoxColumn : Inherits DataGridViewColumn

  Private m_culture As System.Globalization.CultureInfo
  Private m_promptChar As Char
  Private m_includePrompt As Boolean
  Private m_includeLiterals As Boolean
  Private m_validatingType As Type

  Public Sub New()
    MyBase.New(New NumericTextBoxCell())
  End Sub

  Public Overloads Overrides Property CellTemplate() As DataGridViewCell
    Get
      Return MyBase.CellTemplate
    End Get
    Set(ByVal value As DataGridViewCell)
      ' This accepts NumericTextBoxCell or a type derived from it. Nothing skips the check.
      If (value IsNot Nothing) AndAlso Not GetType(NumericTextBoxCell).IsAssignableFrom(value.[GetType]()) Then
        ' Ensure that the cell used for the template is based upon
        '  the NumericTextBoxCell type.
        Dim message As String = "Cell type is not based upon the NumericTextBoxCell."
        Throw New InvalidCastException(message)
      End If
      MyBase.CellTemplate = value
    End Set
  End Property


  Private Shared Function TriBool(ByVal value As Boolean) As System.Windows.Forms.DataGridViewTriState
    Return If(value, System.Windows.Forms.DataGridViewTriState.[True], System.Windows.Forms.DataGridViewTriState.[False])
  End Function

End Class
