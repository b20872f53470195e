''' <summary>
''' Wizard control: owns its pages and shows only the page at SelectedIndex, docked to fill it.
''' </summary>
Public Class Wizard
    Inherits Control

    Private _pages As WizardPagesCollection
    Private _selectedIndex As Integer = -1

    Public Sub New()
        _pages = New WizardPagesCollection(Me)
    End Sub

    Public ReadOnly Property Pages() As WizardPagesCollection
        Get
            Return _pages
        End Get
    End Property

    ''' <summary>
    ''' -1 when there is no page. Set again after a removal, so the shown page is always refreshed.
    ''' </summary>
    Public Property SelectedIndex() As Integer
        Get
            Return _selectedIndex
        End Get
        Set(ByVal Value As Integer)
            _selectedIndex = Value
            PrikaziStranu()
        End Set
    End Property

    Public ReadOnly Property SelectedPage() As WizardPage
        Get
            If _selectedIndex < 0 OrElse _selectedIndex >= _pages.Count Then Return Nothing
            Return _pages(_selectedIndex)
        End Get
    End Property

    Private Sub PrikaziStranu()
        Dim strana As WizardPage = SelectedPage
        Me.SuspendLayout()
        Me.Controls.Clear()
        If Not strana Is Nothing Then
            strana.Dock = DockStyle.Fill
            Me.Controls.Add(strana)
            strana.Visible = True
        End If
        Me.ResumeLayout()
    End Sub

End Class
