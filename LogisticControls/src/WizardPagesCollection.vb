''' <summary>
''' Holds a wizard's pages in a typed list and keeps the owning wizard's SelectedIndex in step with
''' insertions and removals. Every Add, AddRange or Insert selects the page just inserted, so after
''' AddRange the last page is selected. Replacing a page through Item leaves the selection alone.
''' </summary>
Public Class WizardPagesCollection
    Inherits CollectionBase

    Private _owner As Wizard = Nothing

    Public Sub New(ByVal owner As Wizard)
        _owner = owner
    End Sub

    Public Default Property Item(ByVal index As Integer) As WizardPage
        Get
            Return CType(Me.List(index), WizardPage)
        End Get
        Set(ByVal Value As WizardPage)
            Me.List(index) = Value
        End Set
    End Property

    Public Function Add(ByVal value As WizardPage) As Integer
        Return MyBase.List.Add(value)
    End Function

    Public Sub AddRange(ByVal pages() As WizardPage)

        For Each page As WizardPage In pages
            ' Method aufrufen
            Add(page)
        Next

    End Sub
    Public Function IndexOf(ByVal value As WizardPage) As Integer
        Return MyBase.List.IndexOf(value)
    End Function

    Public Sub Insert(ByVal index As Integer, ByVal value As WizardPage)
        Me.List.Insert(index, value)
    End Sub

    Public Sub Remove(ByVal value As WizardPage)
        Me.List.Remove(value)
    End Sub

    Public Function Contains(ByVal value As WizardPage) As Boolean
        Return Me.List.Contains(value)
    End Function

    Protected Overrides Sub OnInsertComplete(ByVal index As Integer, ByVal value As Object)
        MyBase.OnInsertComplete(index, value)
        Me._owner.SelectedIndex = index
    End Sub

    Protected Overrides Sub OnRemoveComplete(ByVal index As Integer, ByVal value As Object)
        MyBase.OnRemoveComplete(index, value)
        ' Selection moves only when the selected page itself was removed. It stays on the same
        ' index, now the next page, or falls back to the last page. With 3 pages and index 2
        ' selected, removal leaves Count 2 and selection 1, and removing the only page gives -1.
        If (Me._owner.SelectedIndex = index) Then
            If index < Me.InnerList.Count Then
                Me._owner.SelectedIndex = index
            Else
                Me._owner.SelectedIndex = InnerList.Count - 1
            End If
        End If
    End Sub

End Class
