Public Class WizardTests

    <Fact>
    Public Sub StranePrateIzborPriDodavanjuIUklanjanju()
        Dim wiz As New Wizard()
        Dim strane() As WizardPage = {New WizardPage(), New WizardPage(), New WizardPage()}
        wiz.Pages.Add(strane(0))
        Assert.Equal(0, wiz.SelectedIndex)
        Assert.Same(strane(0), wiz.Controls(0))
        wiz.Pages.AddRange({strane(1), strane(2)})
        Assert.Equal(2, wiz.SelectedIndex)
        Assert.Same(strane(2), wiz.Controls(0))
        Assert.Equal(1, wiz.Controls.Count)

        ' removing the selected last page selects the new last one
        wiz.Pages.Remove(strane(2))
        Assert.Equal(1, wiz.SelectedIndex)
        Assert.Same(strane(1), wiz.SelectedPage)
        Assert.Same(strane(1), wiz.Controls(0))

        ' removing the selected middle page selects the page that slid into its index
        wiz.Pages.Insert(1, strane(2))
        Assert.Same(strane(2), wiz.Controls(0))
        wiz.Pages.Remove(strane(2))
        Assert.Same(strane(1), wiz.Controls(0))

        ' removing a page that is not selected keeps the index
        wiz.SelectedIndex = 0
        wiz.Pages.Remove(strane(1))
        Assert.Equal(0, wiz.SelectedIndex)

        wiz.Pages.Remove(strane(0))
        Assert.Equal(-1, wiz.SelectedIndex)
        Assert.Equal(0, wiz.Controls.Count)
    End Sub

End Class
