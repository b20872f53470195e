''' <summary>
''' Tests clsNalogSSData: saving commercial orders with their attached documents, customs and
''' executor remarks, status lookups, JCI numbers, deletes, and the vehicle and document
''' specifications. Popuni and NoviNalog are Friend Shared helpers that other test classes also use
''' to build rows and create SS orders. NoviNalog relies on SnimiNalogKomercijala writing the
''' assigned BrojNaloga back into the dataset, and it returns that number for the tests to reload
''' and change. The final test checks that each write fails with a connection error when no server
''' answers.
''' </summary>
<Collection("Baza")>
Public Class NalogSSTests
    Inherits BazaTest

    Private ReadOnly Podaci As New clsNalogSSData

    Public Sub New(ByVal baza As StandIn)
        MyBase.New(baza)
    End Sub

    ''' <summary>Gives every column the caller left empty a value, as the order form does.</summary>
    Friend Shared Sub Popuni(ByVal red As DataRow)
        ' Columns that already hold a value are skipped, so values set by the caller survive.
        ' Strings get "", dates get today, and every other type gets 0 converted to the column's
        ' type, such as Integer 0 or Decimal 0D.
        For Each kolona As DataColumn In red.Table.Columns
            If Not red.IsNull(kolona) Then Continue For
            If kolona.DataType Is GetType(String) Then
                red(kolona) = ""
            ElseIf kolona.DataType Is GetType(Date) Then
                red(kolona) = Date.Today
            Else
                red(kolona) = Convert.ChangeType(0, kolona.DataType)
            End If
        Next
    End Sub

    ''' <summary>Saves a new order with two attached documents and hands back its number.</summary>
    Friend Shared Function NoviNalog(ByVal tip As Integer, Optional ByVal brojSpecifikacije As String = "") As String
        Dim ds As New DSNalogSS
        Dim red = ds.NalogSS.NewNalogSSRow()
        ' An empty BrojNaloga makes SnimiNalogKomercijala assign a number, which NoviNalog returns
        ' from the same row.
        red.BrojNaloga = ""
        red.TipNaloga = tip
        red.StatusNaloga = 3
        red.ERPStatus = 1
        red.UvoznikNaziv = "Uvoznik"
        red.BrojSpecifikacije = brojSpecifikacije
        Popuni(red)
        ds.NalogSS.AddNalogSSRow(red)
        ' F-2 is added before F-1, yet the load test expects F-1 first, so reads do not follow
        ' insert order.
        ds.NalogSSIsprave.AddNalogSSIspraveRow("", 2, "380", "F-2", "")
        ds.NalogSSIsprave.AddNalogSSIspraveRow("", 1, "380", "F-1", "")
        ' A separate instance is created because this Shared helper cannot use the test's Podaci
        ' field.
        Call New clsNalogSSData().SnimiNalogKomercijala(ds)
        Return ds.NalogSS(0).BrojNaloga
    End Function

    <Fact>
    Public Sub SnimiNalogKomercijala_NoviNalogDobijaBroj_UcitajNalog()
        Dim broj = NoviNalog(1)
        Assert.False(String.IsNullOrEmpty(broj))
        Dim ds = Podaci.UcitajNalog(broj)
        Assert.Equal("Uvoznik", ds.NalogSS(0).UvoznikNaziv)
        Assert.Equal(2, ds.NalogSSIsprave.Count)
        Assert.Equal("F-1", ds.NalogSSIsprave(0).BrojIsprave)
        Assert.Equal(broj, ds.NalogSSIsprave(1).BrojNaloga)
        ' A second new order must get a different number from the first.
        Assert.NotEqual(broj, NoviNalog(1))
    End Sub

    <Fact>
    Public Sub SnimiNalogKomercijala_PostojeciNalogZadrzavaBrojIZamenjujeIsprave()
        Dim broj = NoviNalog(1)
        Dim ds = Podaci.UcitajNalog(broj)
        ds.NalogSS(0).UvoznikNaziv = "Drugi"
        ' RemoveNalogSSIspraveRow removes the row without marking it Deleted. The save must still
        ' drop F-2, so the documents are replaced as a set rather than applied row by row.
        ds.NalogSSIsprave.RemoveNalogSSIspraveRow(ds.NalogSSIsprave(1))
        Podaci.SnimiNalogKomercijala(ds)
        Assert.Equal(broj, ds.NalogSS(0).BrojNaloga)
        ds = Podaci.UcitajNalog(broj)
        Assert.Equal("Drugi", ds.NalogSS(0).UvoznikNaziv)
        Assert.Equal(1, ds.NalogSSIsprave.Count)
        Assert.Equal("F-1", ds.NalogSSIsprave(0).BrojIsprave)
    End Sub

    <Fact>
    Public Sub AzurirajNalogCarinskiIIzvrsilac_UpisujuPrimedbe()
        Dim ds = Podaci.UcitajNalog(NoviNalog(2))
        ds.NalogSS(0).PrimedbaCR = "carina"
        Podaci.AzurirajNalogCarinski(ds)
        ds.NalogSS(0).PrimedbaIzvrsilac = "izvrsilac"
        Podaci.AzurirajNalogIzvrsilac(ds)
        Dim red = Podaci.UcitajNalog(ds.NalogSS(0).BrojNaloga).NalogSS(0)
        Assert.Equal("carina", red.PrimedbaCR)
        Assert.Equal("izvrsilac", red.PrimedbaIzvrsilac)
    End Sub

    <Fact>
    Public Sub StatusiITipNaloga()
        Dim broj = NoviNalog(2)
        ' NoviNalog set ERPStatus 1, type 2 and StatusNaloga 3, and these values come back through
        ' the four lookups.
        Assert.Equal(1, Podaci.ERPStatusZaNalogSS(broj))
        Assert.Equal(1, Podaci.DajStatusERP(broj))
        Assert.Equal(2, Podaci.TipZaNalogSS(broj))
        Assert.Equal(3, Podaci.VratiStatusNaloga(broj))
        ' The ERP side marks a sent order with 2, which the status column must hold.
        Sql("UPDATE NalogSS SET ERPStatus = 2 WHERE BrojNaloga = '" & broj & "'")
        Assert.Equal(2, Podaci.DajStatusERP(broj))
        ' An unknown order number gives 0 from both lookups instead of throwing.
        Assert.Equal(0, Podaci.ERPStatusZaNalogSS("nema"))
        Assert.Equal(0, Podaci.TipZaNalogSS("nema"))
    End Sub

    <Fact>
    Public Sub SnimiBrojJCI_ObrisiNalog()
        Dim broj = NoviNalog(1)
        Podaci.SnimiBrojJCI(broj, "JCI-7")
        Assert.Equal("JCI-7", Podaci.UcitajNalog(broj).NalogSS(0).BrojJCI)
        Podaci.ObrisiNalog(broj)
        ' After ObrisiNalog, UcitajNalog returns an empty NalogSS table, while clsNalogData throws
        ' in the same case.
        Assert.Empty(Podaci.UcitajNalog(broj).NalogSS)
    End Sub

    <Fact>
    Public Sub SpecifikacijaVozila_SnimiUcitajObrisi()
        Dim ds As New DSSpecVozilaNalogSS
        ' Rows are keyed on BrojNaloga plus RedniBroj, as FindByBrojNalogaRedniBroj shows. The
        ' second row carries an empty string.
        ds.SpecVozilaNalogSS.AddSpecVozilaNalogSSRow("SV-1", 1, "BG-1", "BG-P1", "RS")
        ds.SpecVozilaNalogSS.AddSpecVozilaNalogSSRow("SV-1", 2, "BG-2", "", "RS")
        Podaci.SnimiSpecifikacijuVozila(ds)
        ds = Podaci.UcitajSpecifikacijuVozila("SV-1")
        Assert.Equal(2, ds.SpecVozilaNalogSS.Count)
        ds.SpecVozilaNalogSS.FindByBrojNalogaRedniBroj("SV-1", 2).RegBroj = "NS-2"
        ' Saving the reloaded set after changing RegBroj updates row 2 in place. After row 1 is
        ' deleted, only that changed row remains.
        Podaci.SnimiSpecifikacijuVozila(ds)
        Podaci.ObrisiSpecifikacijuVozila("SV-1", 1)
        Dim vozila = Podaci.UcitajSpecifikacijuVozila("SV-1").SpecVozilaNalogSS
        Assert.Equal(1, vozila.Count)
        Assert.Equal("NS-2", vozila(0).RegBroj)
    End Sub

    <Fact>
    Public Sub SpecifikacijaIsprava_SnimiUcitajObrisi()
        Dim ds As New DSSpecIspravaNalogSS
        ' The decimal mass 100.5 must come back exactly as saved.
        ds.SpecIspravaNalogSS.AddSpecIspravaNalogSSRow("SI-1", 1, "10", "T1", "11", "2026", 1, 100.5D, 3)
        ds.SpecIspravaNalogSS.AddSpecIspravaNalogSSRow("SI-1", 2, "10", "T1", "12", "2026", 2, 7D, 1)
        Podaci.SnimiSpecifikacijuIsprava(ds)
        ds = Podaci.UcitajSpecifikacijuIsprava("SI-1")
        Assert.Equal(100.5D, ds.SpecIspravaNalogSS.FindByBrojNalogaRedniBroj("SI-1", 1).BrutoMasa)
        ds.SpecIspravaNalogSS.FindByBrojNalogaRedniBroj("SI-1", 1).BrojKoleta = 9
        Podaci.SnimiSpecifikacijuIsprava(ds)
        Podaci.ObrisiSpecifikacijuIsprava("SI-1", 2)
        Dim isprave = Podaci.UcitajSpecifikacijuIsprava("SI-1").SpecIspravaNalogSS
        Assert.Equal(1, isprave.Count)
        Assert.Equal(9, isprave(0).BrojKoleta)
    End Sub

    ' Isprava obrisana u datasetu (Delete, kao iz tabele na formi) nestaje iz naloga.
    <Fact>
    Public Sub SnimiNalogKomercijala_ObrisanaIspravaSeUklanja()
        Dim broj = NoviNalog(1)
        Dim ds = Podaci.UcitajNalog(broj)
        ' Delete marks the row Deleted instead of removing it, and the save must also remove a row
        ' in that state.
        ds.NalogSSIsprave(1).Delete()
        Podaci.SnimiNalogKomercijala(ds)
        Assert.Equal(1, Podaci.UcitajNalog(broj).NalogSSIsprave.Count)
    End Sub

    <Fact>
    Public Sub Snimi_BezServeraJavljaGreskuVeze()
        ' Empty datasets are enough to reach the connection, which must fail with the connection
        ' error.
        NalogPrevozneIspraveTests.BezServera(Baza, Sub() Podaci.SnimiNalogKomercijala(New DSNalogSS),
                                             Sub() Podaci.AzurirajNalogCarinski(New DSNalogSS),
                                             Sub() Podaci.AzurirajNalogIzvrsilac(New DSNalogSS),
                                             Sub() Podaci.ObrisiNalog("x"))
    End Sub

End Class
