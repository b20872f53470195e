''' <summary>
''' Typed list of Icon objects built on CollectionBase. It raises ItemAdded and ItemRemoved after
''' each insert or removal completes. The CollectionBase hooks reject any value whose type is not
''' exactly Icon before the list changes, so a rejected value leaves the contents unchanged.
''' </summary>
Public Class IconCollection : Inherits CollectionBase

  Public Event ItemAdded(ByVal sender As Object)
  Public Event ItemRemoved(ByVal sender As Object)

  Public ReadOnly Property Name() As String
    Get
      ' Returns a fixed string, whatever the contents.
      Return "Naimenovanja"
    End Get
  End Property

  Default Public Property Item(ByVal index As Integer) As Icon
    Get
      Return CType(List(index), Icon)
    End Get
    Set(ByVal Value As Icon)
      ' Replacing an item raises neither event.
      List(index) = Value
    End Set
  End Property

  ''' <summary>
  ''' Only stored here; nothing in this collection resizes icons to it.
  ''' </summary>
  Private _ImageSize As New Size(16, 16)
  Public Property ImageSize() As Size
    Get
      Return Me._ImageSize
    End Get
    Set(ByVal Value As Size)
      Me._ImageSize = Value
    End Set
  End Property

  Public Function Add(ByVal value As Icon) As Integer
    Return List.Add(value)
  End Function

  Public Function IndexOf(ByVal value As Icon) As Integer
    Return List.IndexOf(value)
  End Function

  Public Sub Insert(ByVal index As Integer, ByVal value As Icon)
    List.Insert(index, value)
  End Sub

  Public Sub Remove(ByVal value As Icon)
    List.Remove(value)
  End Sub

  Public Function Contains(ByVal value As Icon) As Boolean
    Return List.Contains(value)
  End Function

  Protected Overrides Sub OnInsert(ByVal index As Integer, ByVal value As [Object])
    ' Requires an exact type match. Icon is sealed, so no subtype could pass in any case.
    If value.GetType() IsNot GetType(Icon) Then
      Throw New ArgumentException("value must be of type Icon.", "value")
    End If
  End Sub

  Protected Overrides Sub OnRemove(ByVal index As Integer, ByVal value As [Object])
    If value.GetType() IsNot GetType(Icon) Then
      Throw New ArgumentException("value must be of type Icon.", "value")
    End If
  End Sub

  Protected Overrides Sub OnSet(ByVal index As Integer, ByVal oldValue As [Object], ByVal newValue As [Object])
    If newValue.GetType() IsNot GetType(Icon) Then
      Throw New ArgumentException("value must be of type Icon.", "value")
    End If
  End Sub

  Protected Overrides Sub OnValidate(ByVal value As [Object])
    If value.GetType() IsNot GetType(Icon) Then
      Throw New ArgumentException("value must be of type Icon.")
    End If
  End Sub

  Protected Overrides Sub OnInsertComplete(ByVal index As Integer, ByVal value As [Object])
    MyBase.OnInsertComplete(index, value)
    ' Raised after the item is in the list, with the icon passed as sender.
    RaiseEvent ItemAdded(value)
  End Sub

  Protected Overrides Sub OnRemoveComplete(ByVal index As Integer, ByVal value As [Object])
    MyBase.OnRemoveComplete(index, value)
    RaiseEvent ItemRemoved(value)
  End Sub
End Class
