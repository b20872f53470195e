''' <summary>
''' Exercises clsNalogData against the database shared by the "Baza" collection. NoviNalog builds an
''' order in memory, SnimiNalog saves it and UcitajNalog reads it back, to check generated IDs,
''' invoice sorting, the 50-item cap, null tariff codes, edits and deletes. Every test depends on
''' SnimiNalog writing the generated NalogID back into the dataset it was given, because later calls
''' read the ID from ds.NalogCarinjenje(0). Further tests cover the ERP list, finding an SS order by
''' specification number, saving a JCI number, and failing cleanly when no server answers.
''' </summary>
<Collection("Baza")>
Public Class NalogCarinjenjeTests
    Inherits BazaTest

    Private ReadOnly Podaci As New clsNalogData

    Public Sub New(ByVal baza As StandIn)
        MyBase.New(baza)
    End Sub

    ''' <summary>A new order whose items 1..stavke run against the invoice order (invoice "B" first).</summary>
    Private Shared Function NoviNalog(ByVal stavke As Integer, Optional ByVal sortirano As Boolean = False) As DSNalogCarinjenje
        Dim ds As New DSNalogCarinjenje
        Dim red = ds.NalogCarinjenje.NewNalogCarinjenjeRow()
        ' An empty NalogID marks the order as new, and saving fills in the key. The first test
        ' checks that key on both the header row and an item row.
        red.NalogID = ""
        red.NazivFirme = "Firma"
        red.Sortirano = sortirano
        ' Popuni runs before AddNalogCarinjenjeRow so that every column that rejects nulls already
        ' holds a value when the row enters the table.
        NalogSSTests.Popuni(red)
        ds.NalogCarinjenje.AddNalogCarinjenjeRow(red)
        For i As Integer = 1 To stavke
            Dim stavka = ds.NalogCarinjenjeStavka.NewNalogCarinjenjeStavkaRow()
            stavka.NalogID = ""
            stavka.RedniBroj = i
            ' Item 1 gets invoice "B" and all later items get "A", so the item-number order and
            ' the invoice order disagree. That is why a sorted load is expected to put an "A" item
            ' first.
            stavka.BrojFakture = If(i = 1, "B", "A")
            stavka.RBFaktura = i
            stavka.TarifnaOznakaK = "K" & i
            NalogSSTests.Popuni(stavka)
            ds.NalogCarinjenjeStavka.AddNalogCarinjenjeStavkaRow(stavka)
        Next
        Return ds
    End Function

    <Fact>
    Public Sub SnimiNalog_NoviNalogDobijaID_UcitajNalogSortiranINe()
        Dim ds = NoviNalog(2)
        Podaci.SnimiNalog(ds)
        Dim id = ds.NalogCarinjenje(0).NalogID
        Assert.False(String.IsNullOrEmpty(id))
        Assert.Equal(id, ds.NalogCarinjenjeStavka(1).NalogID)
        Dim ucitano = Podaci.UcitajNalog(id, False)
        Assert.Equal("Firma", ucitano.NalogCarinjenje(0).NazivFirme)
        Assert.Equal(2, ucitano.NalogCarinjenjeStavka.Count)
        ' Passing True to UcitajNalog sorts the items by invoice. With items B and A, the first
        ' row returned is the "A" one.
        Assert.Equal("A", Podaci.UcitajNalog(id, True).NalogCarinjenjeStavka(0).BrojFakture)
    End Sub

    ' Nalog snimljen lokalno (bez statusa) ide na listu za ERP dok se slanje ne potvrdi.
    <Fact>
    Public Sub SnimiNalog_NoviNalogIdeNaListuZaERP()
        Dim ds = NoviNalog(1)
        ds.NalogCarinjenje(0).TipNaloga = 1
        Podaci.SnimiNalog(ds)
        Dim id = ds.NalogCarinjenje(0).NalogID
        Dim erp As New clsERPData
        ' The lambda reads the ERP list again on each call, so the count can be compared before
        ' and after PotvrdiSlanjeNaloga. The filter is a DataTable.Select expression that matches
        ' Broj to the new ID.
        Dim naListi = Function() erp.DajListuNalogaERP().vNalogCarinjenje.Select("Broj = '" & id & "'").Length
        Assert.Equal(1, naListi())
        erp.PotvrdiSlanjeNaloga(id)
        Assert.Equal(0, naListi())
    End Sub

    <Fact>
    Public Sub UcitajNalog_SnimljenoSortiranoUvekSortira()
        Dim ds = NoviNalog(2, True)
        Podaci.SnimiNalog(ds)
        ' Sortirano was saved as True on the header, so the load comes back sorted even though
        ' False is passed.
        Assert.Equal("A", Podaci.UcitajNalog(ds.NalogCarinjenje(0).NalogID, False).NalogCarinjenjeStavka(0).BrojFakture)
    End Sub

    <Fact>
    Public Sub SnimiNalog_DemoSnimaStavkeDo50()
        ' 52 items are saved but only 50 come back, and the highest RedniBroj is 50. So the cap
        ' keeps items 1 to 50 and drops 51 and 52.
        Dim ds = NoviNalog(52)
        Podaci.SnimiNalog(ds)
        Dim stavke = Podaci.UcitajNalog(ds.NalogCarinjenje(0).NalogID, False).NalogCarinjenjeStavka
        Assert.Equal(50, stavke.Count)
        Assert.Equal(50, stavke.Cast(Of DSNalogCarinjenje.NalogCarinjenjeStavkaRow)().Max(Function(s) s.RedniBroj))
    End Sub

    <Fact>
    Public Sub SnimiNalog_StavkaBezTarifneOznakeKSnimaPrazno()
        Dim ds = NoviNalog(2)
        ' Item 2's tariff code is null before saving and must load as an empty string, while item
        ' 1 keeps "K1".
        ds.NalogCarinjenjeStavka(1).SetTarifnaOznakaKNull()
        Podaci.SnimiNalog(ds)
        Dim stavke = Podaci.UcitajNalog(ds.NalogCarinjenje(0).NalogID, False).NalogCarinjenjeStavka
        Assert.Equal("K1", stavke.FindByNalogIDRedniBroj(ds.NalogCarinjenje(0).NalogID, 1).TarifnaOznakaK)
        Assert.Equal("", stavke.FindByNalogIDRedniBroj(ds.NalogCarinjenje(0).NalogID, 2).TarifnaOznakaK)
    End Sub

    <Fact>
    Public Sub SnimiNalog_PostojeciNalogMenjaStavke()
        Dim ds = NoviNalog(2)
        Podaci.SnimiNalog(ds)
        Dim id = ds.NalogCarinjenje(0).NalogID
        ' The second save works on the reloaded dataset. The asserts require that it keeps the
        ' same ID, changes item 2 in place and adds no duplicate items.
        ds = Podaci.UcitajNalog(id, False)
        ds.NalogCarinjenjeStavka.FindByNalogIDRedniBroj(id, 2).NazivRobe = "Roba"
        Podaci.SnimiNalog(ds)
        Assert.Equal(id, ds.NalogCarinjenje(0).NalogID)
        Dim stavke = Podaci.UcitajNalog(id, False).NalogCarinjenjeStavka
        Assert.Equal(2, stavke.Count)
        Assert.Equal("Roba", stavke.FindByNalogIDRedniBroj(id, 2).NazivRobe)
    End Sub

    <Fact>
    Public Sub ObrisiStavkuNaloga_ObrisiNalog()
        Dim ds = NoviNalog(2)
        Podaci.SnimiNalog(ds)
        Dim id = ds.NalogCarinjenje(0).NalogID
        Podaci.ObrisiStavkuNaloga(id, 1)
        Dim stavke = Podaci.UcitajNalog(id, False).NalogCarinjenjeStavka
        Assert.Equal(1, stavke.Count)
        Assert.Equal(2, stavke(0).RedniBroj)
        Podaci.ObrisiNalog(id)
        ' Once the order is deleted, UcitajNalog throws for its ID instead of returning an empty
        ' dataset.
        Assert.ThrowsAny(Of Exception)(Function() Podaci.UcitajNalog(id, False))
    End Sub

    <Fact>
    Public Sub DajBrojNalogaSS_PoBrojuSpecifikacije()
        ' The SS order is created through NalogSSTests.NoviNalog with a specification number. An
        ' unknown number must give Nothing.
        Dim broj = NalogSSTests.NoviNalog(1, "SP-9")
        Assert.Equal(broj, Podaci.DajBrojNalogaSS("SP-9"))
        Assert.Null(Podaci.DajBrojNalogaSS("SP-nema"))
    End Sub

    <Fact>
    Public Sub SnimiBrojJCI()
        Dim ds = NoviNalog(1)
        Podaci.SnimiNalog(ds)
        Podaci.SnimiBrojJCI(ds.NalogCarinjenje(0).NalogID, "JCI-3")
        Assert.Equal("JCI-3", Podaci.UcitajNalog(ds.NalogCarinjenje(0).NalogID, False).NalogCarinjenje(0).BrojJCI)
    End Sub

    <Fact>
    Public Sub Snimi_BezServeraJavljaGreskuVeze()
        ' Both calls run through BezServera, so each must throw a connection error rather than a
        ' NullReferenceException.
        NalogPrevozneIspraveTests.BezServera(Baza, Sub() Podaci.ObrisiStavkuNaloga("x", 1), Sub() Podaci.SnimiBrojJCI("x", "y"))
    End Sub

End Class
