''' <summary>
''' Checks the overview classes for customs orders, SS orders, forms and regulations against rows
''' inserted directly with SQL. The order tests call UcitajNaloge and UcitajNalogeSS with a list of
''' codes, a mode (1 or 2), a date range and free filter text. Lista and Brojevi turn the inputs and
''' outputs into plain values, so each assert checks both which rows come back and in what order.
''' The form and regulation tests run a full cycle of saving files, loading by group, opening the
''' stored bytes and deleting.
''' </summary>
<Collection("Baza")>
Public Class NalogPregledTests
    Inherits BazaTest

    Public Sub New(ByVal baza As StandIn)
        MyBase.New(baza)
    End Sub

    Private Shared Function Lista(ParamArray oznake() As Integer) As ArrayList
        ' Wraps the codes in the ArrayList that the overview methods take as their list of types
        ' or statuses.
        Return New ArrayList(oznake)
    End Function

    Private Shared Function Brojevi(ByVal tabela As DataTable) As String
        ' Joins the Broj column of every row in table order, for example "PN-1,PN-3", so a wrong
        ' row or a wrong order both fail the assert.
        Return String.Join(",", tabela.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("Broj"))))
    End Function

    <Fact>
    Public Sub DajGrupeNaloga_IDajGrupeNalogaSS()
        ' The group tables store VrstaNalogaID and Brisanje, but the dataset exposes them as
        ' VrstaID and Dodavanje, as the asserts below show.
        Sql("INSERT INTO GrupeNaloga (GrupaID, Naziv, NadGrupaID, Brisanje, VrstaNalogaID, TipGrupe) VALUES (1, N'Uvoz', 0, 0, 4, 1)")
        Sql("INSERT INTO GrupeNalogaSS (GrupaID, Naziv, NadGrupaID, Brisanje, VrstaNalogaID, TipGrupe) VALUES (2, N'Poslati', 0, 1, 2, 2)")
        Dim grupa = New clsPregledNalogaData().DajGrupeNaloga().FindByGrupaID(1)
        Assert.Equal(4, grupa.VrstaID)
        Assert.Equal(0, grupa.Dodavanje)
        grupa = New clsPregledNalogaSSData().DajGrupeNalogaSS().FindByGrupaID(2)
        Assert.Equal("Poslati", grupa.Naziv)
        Assert.Equal(2, grupa.TipGrupe)
    End Sub

    <Fact>
    Public Sub UcitajNaloge_PoVrstiIliERPStatusuUOpseguDatuma()
        ' PN-3 falls late in the evening of the upper bound's day and is still returned, so the
        ' upper bound covers that whole day. PN-4, dated the next day, is never returned.
        For Each n In {"'PN-3', 7, 1, '2026-03-10T23:30:00'", "'PN-1', 7, 2, '2026-03-01'", "'PN-2', 8, 1, '2026-03-05'", "'PN-4', 7, 1, '2026-03-11'"}
            Sql("INSERT INTO NalogCarinjenje (NalogID, VrstaNalogaID, ERPStatus, Datum) VALUES (" & n & ")")
        Next
        Dim pregled As New clsPregledNalogaData
        Dim od As New Date(2026, 3, 1), [do] As New Date(2026, 3, 10)
        ' In mode 1 the list filters on VrstaNalogaID. Code 7 gives PN-1 and PN-3, because PN-2
        ' has type 8 and PN-4 is out of range.
        Assert.Equal("PN-1,PN-3", Brojevi(pregled.UcitajNaloge(Lista(7), 1, od, [do], "")))
        ' In mode 2 the list holds ERPStatus values. Status 1 gives PN-2 and PN-3, and a filter of
        ' a single space acts the same as no filter.
        Assert.Equal("PN-2,PN-3", Brojevi(pregled.UcitajNaloge(Lista(1), 2, od, [do], " ")))
        Assert.Equal("PN-1,PN-2,PN-3", Brojevi(pregled.UcitajNaloge(Lista(1, 2), 2, od, [do], "")))
        ' The filter text narrows the result further. Types 7 and 8 combined with "VrstaNalogaID =
        ' 8" leave only PN-2.
        Assert.Equal("PN-2", Brojevi(pregled.UcitajNaloge(Lista(7, 8), 1, od, [do], "VrstaNalogaID = 8")))
    End Sub

    <Fact>
    Public Sub UcitajNalogeSS_PoVrstiIliERPStatusuUOpseguDatuma()
        ' SS-3 is dated outside the range and never appears. ERPStatus 0 on SS-2 and 1 on SS-1
        ' keep the two apart in mode 2.
        For Each n In {"'SS-2', 5, 0, '2026-04-02', N'OJ2'", "'SS-1', 5, 1, '2026-04-01', N'OJ1'", "'SS-3', 6, 1, '2026-05-01', N'OJ1'"}
            Sql("INSERT INTO NalogSS (BrojNaloga, VrstaNalogaID, ERPStatus, DatumKreiranja, OJKom) VALUES (" & n & ")")
        Next
        Dim pregled As New clsPregledNalogaSSData
        Dim od As New Date(2026, 4, 1), [do] As New Date(2026, 4, 30)
        ' The result is SS-1,SS-2 even though SS-2 was inserted first, so the output order does
        ' not follow insert order.
        Assert.Equal("SS-1,SS-2", Brojevi(pregled.UcitajNalogeSS(Lista(5, 6), 1, od, [do], "")))
        Assert.Equal("SS-1", Brojevi(pregled.UcitajNalogeSS(Lista(1), 2, od, [do], "")))
        Assert.Equal("SS-2", Brojevi(pregled.UcitajNalogeSS(Lista(5), 1, od, [do], "OJKom = 'OJ2'")))
    End Sub

    <Fact>
    Public Sub Formulari_SnimiUcitajOtvoriObrisi()
        Sql("INSERT INTO GrupeFormulara (GrupaID, Naziv, NadGrupaID, Brisanje, DodavanjeGrupa, FormularID, TipGrupe) VALUES (3, N'Ugovori', 0, 1, 1, 9, 1)")
        Dim pregled As New clsPregledFormularaData
        Dim grupa = pregled.DajGrupeFormulara().FindByGrupaID(3)
        Assert.Equal(9, grupa.VrstaID)
        Assert.Equal(1, grupa.Dodavanje)
        ' Two forms are saved in group 9 and one in group 10. Loading group 9 returns Alfa before
        ' Beta, which is the reverse of the save order.
        pregled.SnimNoviFormular("F-B", "c:\f\b.doc", "Beta", New Byte() {1, 2, 3}, 9, 1)
        pregled.SnimNoviFormular("F-A", "c:\f\a.doc", "Alfa", New Byte() {4}, 9, 1)
        pregled.SnimNoviFormular("F-C", "c:\f\c.doc", "Cena", New Byte() {5}, 10, 1)
        Dim formulari = pregled.UcitajFormulare("", Lista(9))
        Assert.Equal({"Alfa", "Beta"}, formulari.Cast(Of DSFormulari.FormulariRow)().Select(Function(r) r.Naziv))
        ' The filter text combines with the group list, so across groups 9 and 10 only the "Cena"
        ' form matches LIKE 'C%'.
        formulari = pregled.UcitajFormulare("Naziv LIKE 'C%'", Lista(9, 10))
        Assert.Equal(1, formulari.Count)
        Assert.Equal("F-C", formulari(0).FormularID)
        Assert.Equal(New Byte() {1, 2, 3}, pregled.OtvoriFormular("F-B"))
        pregled.ObrisiFormular("F-B")
        ' After the delete, OtvoriFormular returns Nothing instead of throwing.
        Assert.Null(pregled.OtvoriFormular("F-B"))
    End Sub

    <Fact>
    Public Sub Propisi_SnimiUcitajOtvoriObrisi()
        Sql("INSERT INTO GrupePropisa (GrupaID, Naziv, NadGrupaID, Brisanje, PropisID, TipGrupe) VALUES (4, N'Zakoni', 0, 0, 3, 1)")
        Dim pregled As New clsPregledPropisaData
        Assert.Equal(3, pregled.DajGrupePropisa().FindByGrupaID(4).VrstaID)
        ' P-2 is saved before P-1, yet "Zakon A" loads first. The last argument comes back as
        ' TipPropisa 2 on the loaded rows.
        pregled.SnimiPropis("P-2", "Zakon B", 3, New Byte() {7, 8}, 2)
        pregled.SnimiPropis("P-1", "Zakon A", 3, New Byte() {9}, 2)
        pregled.SnimiPropis("P-3", "Uredba", 4, New Byte() {9}, 2)
        Dim propisi = pregled.UcitajPropise("", Lista(3))
        Assert.Equal({"Zakon A", "Zakon B"}, propisi.Cast(Of DSPropisi.PropisiRow)().Select(Function(r) r.Naziv))
        Assert.Equal(2, propisi(0).TipPropisa)
        propisi = pregled.UcitajPropise("Naziv = 'Zakon B'", Lista(3, 4))
        Assert.Equal(1, propisi.Count)
        Assert.Equal("P-2", propisi(0).PropisID)
        Assert.Equal(New Byte() {7, 8}, pregled.OtvoriPropis("P-2"))
        pregled.ObrisiPropis("P-2")
        ' Opening a deleted regulation returns Nothing, the same as for forms.
        Assert.Null(pregled.OtvoriPropis("P-2"))
    End Sub

End Class
