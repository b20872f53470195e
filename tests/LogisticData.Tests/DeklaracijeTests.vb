Imports Logistic.Documents

''' <summary>
''' JCI i sazete deklaracije, DCV, spisak posiljki, uneta naimenovanja i KC, kroz stand-in.
''' </summary>
<Collection("Baza")>
Public Class DeklaracijeTests
    Inherits BazaTest

    Private ReadOnly jci As New clsJCIData

    ''' <summary>
    ''' Passes the object shared by the Baza collection on to BazaTest; the offline test at the end
    ''' hands it on again through Baza.
    ''' </summary>
    Public Sub New(ByVal baza As StandIn)
        MyBase.New(baza)
    End Sub

    ' Nova deklaracija: svaka stavka ima jedan obracun i jednu prilozenu ispravu.
    Private Shared Function NovaJCI(brojStavki As Integer) As clsDeklaracija
        ' The header values are fixed. KCStatus starts at 1, which the KC test expects to become 2
        ' on delivery and 1 again afterwards, and Postupak is "4000".
        Dim d As New clsDeklaracija With {.OrgJedID = "1", .KorisnikID = "1", .Opis = "Proba", .RUB1P3 = "KC", .KCStatus = 1, .Postupak = "4000"}
        ' With brojStavki = 0 the loop does not run and the declaration has no items; every caller
        ' passes at least 1.
        For i = 1 To brojStavki
            ' RUB33P1 "8471" and RUB33P2 "30" are what the search test later finds as
            ' TarifnaOznaka '847130'. "Racunar " & i is what its search for "acunar" matches.
            Dim n As New clsNaimenovanje With {.RedniBroj = i, .RUB31P4 = "Racunar " & i, .RUB33P1 = "8471", .RUB33P2 = "30", .RUB35P1 = 10.5D}
            ' NaimRBr = i ties the charge to item i, and RedniBroj restarts at 1, so an n-item
            ' declaration yields n charge rows. Iznos is text, which is why a later check compares
            ' '99.00' as a string.
            n.Obracuni.Add(New clsObracunDazbina With {.NaimRBr = i, .RedniBroj = 1, .Vrsta = "1010", .Iznos = "12.50"})
            ' BrojDeklaracije is left empty here because saving must fill it in. BrojDok "F-" & i
            ' gives "F-1" for item 1.
            n.PrilozeneIsprave.Add(New clsPrilozeneIsprave With {.NaimRBr = i, .RedniBroj = 1, .Sifra = "380", .BrojDok = "F-" & i})
            d.Naimenovanja.Add(n)
        Next
        Return d
    End Function

    ''' <summary>
    ''' SnimiDeklaraciju writes BrojDokumenta and Izmena back onto d, so every later call in a test
    ''' uses the returned object as its key.
    ''' </summary>
    Private Function Snimljena(brojStavki As Integer) As clsDeklaracija
        Dim d = NovaJCI(brojStavki)
        jci.SnimiDeklaraciju(d)
        Return d
    End Function

    <Fact>
    Public Sub SnimiDeklaraciju_NovaSaStavkamaObracunomIIspravama()
        Dim d = Snimljena(2)
        ' A new declaration has no number until it is saved, so a non-empty number and an Izmena
        ' value show that the save assigned both.
        Assert.NotEqual("", d.BrojDokumenta)
        Assert.NotNull(d.Izmena)
        ' Index 1 is the second item, so the number must reach the documents under every item, not
        ' only the first.
        Assert.Equal(d.BrojDokumenta, d.Naimenovanja(1).PrilozeneIsprave(0).BrojDeklaracije)
        ' Reads the declaration back from the database rather than from d, so the counts below
        ' come from what was stored.
        Dim ds = jci.OtvoriJCI(d.BrojDokumenta)
        Assert.Equal("Proba", ds.Deklaracija(0).Opis)
        Assert.Equal(2, ds.DeklaracijaNaimenovanje.Count)
        Assert.Equal(2, ds.DeklaracijaObracun.Count)
        Assert.Equal(2, ds.NaimPrilozeneIsprave.Count)
    End Sub

    <Fact>
    Public Sub ProveriDeklaraciju_EPDStatus_BrojDeklaracija()
        ' The count is read before saving, so the check is relative to whatever rows earlier tests
        ' left behind.
        Dim pre = jci.VratiBrojDeklaracija()
        Dim d = Snimljena(1)
        Assert.True(jci.ProveriDeklaraciju(d.BrojDokumenta))
        ' "nema" matches no saved number, so the check must answer False instead of failing.
        Assert.False(jci.ProveriDeklaraciju("nema"))
        Assert.Equal(0, jci.DajEPDStatusDeklaracije(d.BrojDokumenta))
        Assert.Equal(pre + 1, jci.VratiBrojDeklaracija())
    End Sub

    <Fact>
    Public Sub InsertIObrisiNaimenovanje_ObrisiIspravu()
        Dim d = Snimljena(1)
        ' An item added on its own must carry BrojDeklaracije itself, because it does not pass
        ' through SnimiDeklaraciju, which fills that value in.
        Dim n As New clsNaimenovanje With {.BrojDeklaracije = d.BrojDokumenta, .RedniBroj = 2}
        n.Obracuni.Add(New clsObracunDazbina With {.BrojDeklaracije = d.BrojDokumenta, .NaimRBr = 2, .RedniBroj = 1})
        jci.InsertNaimenovanje(n, d.Izmena)
        Assert.Equal(2, jci.OtvoriJCI(d.BrojDokumenta).DeklaracijaNaimenovanje.Count)

        ' Brisanje stavke brise i njen obracun.
        jci.ObrisiNaimenovanje(n, d.Izmena)
        ' Removes the single attached document that NovaJCI gave item 1, so NaimPrilozeneIsprave
        ' ends up empty while item 1 and its charge remain.
        jci.ObrisiIspravu(1, d.BrojDokumenta, 1)
        Dim ds = jci.OtvoriJCI(d.BrojDokumenta)
        ' Only item 1 is left. A charge count of 1 shows that the charge added for item 2 was
        ' removed with it.
        Assert.Equal(1, ds.DeklaracijaNaimenovanje.Count)
        Assert.Equal(1, ds.DeklaracijaObracun.Count)
        Assert.Equal(0, ds.NaimPrilozeneIsprave.Count)
    End Sub

    <Fact>
    Public Sub SnimiBrojKontrolnikZaJCI_VracaNovuIzmenu()
        Dim d = Snimljena(1)
        ' The returned Izmena differs from the one the save produced, so a caller holding the old
        ' value must take the new one.
        Dim izmena = jci.SnimiBrojKontrolnikZaJCI(d.BrojDokumenta, "K-77")
        Assert.NotEqual(d.Izmena, izmena)
        Assert.Equal("K-77", jci.OtvoriJCI(d.BrojDokumenta).Deklaracija(0).NAPBrojKontrolnik)
        ' For a number with no declaration the call returns Nothing instead of an Izmena.
        Assert.Null(jci.SnimiBrojKontrolnikZaJCI("nema", "K-1"))
    End Sub

    <Fact>
    Public Sub UsitajZaglavlja_JednoIVise()
        Dim a = Snimljena(1)
        Dim b = Snimljena(1)
        Assert.Equal(a.BrojDokumenta, jci.UsitajDeklaracijuZaglavlje(a.BrojDokumenta)(0).BrojDokumenta)
        ' "nema" is skipped without error, so three numbers yield two headers.
        Dim lista = jci.UsitajListuDeklaracijaZaglavlje({a.BrojDokumenta, b.BrojDokumenta, "nema"})
        Assert.Equal(2, lista.Count)
    End Sub

    <Fact>
    Public Sub SpecifikacijaVozila_SnimiUcitajObrisi()
        Dim broj = Snimljena(1).BrojDokumenta
        Dim ds As New DSSpecifikacijaVozila
        ' Both rows belong to one declaration and differ only in the second column, 1 and 2, which
        ' ObrisiStavkuSpecifikacijeVozila later uses to pick one.
        ds.SpecifikacijaVozila.AddSpecifikacijaVozilaRow(broj, 1, "BG-1", "BG-P1", "RS")
        ds.SpecifikacijaVozila.AddSpecifikacijaVozilaRow(broj, 2, "NS-2", "NS-P2", "RS")
        jci.SnimiSpecifikacijuVozila(broj, ds)
        ' Saving the same data set a second time must not duplicate rows, so the count stays at 2.
        jci.SnimiSpecifikacijuVozila(broj, ds)
        Assert.Equal(2, jci.UcitajSpecifikacijuVozila(broj).SpecifikacijaVozila.Count)
        ' Deleting entry 1 leaves "NS-2" as the first and only row.
        jci.ObrisiStavkuSpecifikacijeVozila(broj, 1)
        Assert.Equal("NS-2", jci.UcitajSpecifikacijuVozila(broj).SpecifikacijaVozila(0).RegBroj)
        jci.ObrisiSpecifikacijuVozila(broj)
        Assert.Equal(0, jci.UcitajSpecifikacijuVozila(broj).SpecifikacijaVozila.Count)
    End Sub

    <Fact>
    Public Sub SpecifikacijaIsprava_SnimiUcitajObrisi()
        Dim broj = Snimljena(1).BrojDokumenta
        Dim ds As New DSSpecifikacijaIsprava
        For rb = 1 To 3
            ' Adds three rows, all under item 1 (the second argument), numbered 1 to 3 by rb.
            ds.SpecifikacijaIsprava.AddSpecifikacijaIspravaRow(broj, 1, rb, "10010", "N380", "F-" & rb, "2026", 1, 12.5D, 3, "")
        Next
        jci.SnimiSpecifikacijuIsprava(ds)
        Assert.Equal(3, jci.UcitajSpecifikacijuIsprava(broj, 1).SpecifikacijaIsprava.Count)
        ' Deletes only row 2 of item 1, so two of the three remain.
        jci.ObrisiSpecifikacijuIsprava(broj, 1, 2)
        Assert.Equal(2, jci.UcitajSpecifikacijuIsprava(broj, 1).SpecifikacijaIsprava.Count)
        ' Deletes every row of item 1 in one call.
        jci.ObrisiSpecifikacijuIspravaZaNaimenovanje(broj, 1)
        Assert.Equal(0, jci.UcitajSpecifikacijuIsprava(broj, 1).SpecifikacijaIsprava.Count)
    End Sub

    <Fact>
    Public Sub SazetaDeklaracija_SnimiDodajObrisiUcitaj()
        Dim sz As New clsSazetaData
        Dim pre = sz.VratiBrojDeklaracija()
        Dim sd As New clsSazetaDeklaracija With {.Opis = "SD", .Postupak = 1, .Datum = Date.Today}
        sd.Naimenovanja.Add(New clsSazetaNaimenovanje With {.RedniBroj = 1, .RUB8P1 = "Paketi", .RUB10P1 = 5D, .MRN = "M1"})
        ' Like SnimiDeklaraciju, this fills BrojDokumenta and Izmena on sd.
        sz.SnimiSazetuDeklaraciju(sd)
        Assert.True(sz.ProveriDeklaraciju(sd.BrojDokumenta))
        Assert.Equal(pre + 1, sz.VratiBrojDeklaracija())

        Dim druga As New clsSazetaNaimenovanje With {.BrojDeklaracije = sd.BrojDokumenta, .RedniBroj = 2}
        ' The second item is written straight to the database; sd.Naimenovanja still lists only
        ' item 1.
        sz.DodajSazetaNaimenovanje(druga, sd.Izmena)
        sd.Opis = "SD izmena"
        ' Resaving the header from sd must keep the directly added item 2, as the count of 2 below
        ' confirms.
        sz.SnimiSazetuDeklaraciju(sd)
        Dim ds = sz.UcitajSazetuDeklaraciju(sd.BrojDokumenta)
        Assert.Equal("SD izmena", ds.SazetaDeklaracija(0).Opis)
        Assert.Equal(2, ds.SazetaDeklaracijaNaimenovanje.Count)
        sz.ObrisiNaimenovanje(druga, sd.Izmena)
        Assert.Equal(1, sz.UcitajSazetuDeklaraciju(sd.BrojDokumenta).SazetaDeklaracijaNaimenovanje.Count)
    End Sub

    <Fact>
    Public Sub SazetaDeklaracija_SpecifikacijaVozila()
        Dim sz As New clsSazetaData
        Dim sd As New clsSazetaDeklaracija With {.Opis = "SD", .Postupak = 1}
        sz.SnimiSazetuDeklaraciju(sd)
        Dim broj = sd.BrojDokumenta
        Dim ds As New DSSpecifikacijaVozila
        ds.SpecifikacijaVozila.AddSpecifikacijaVozilaRow(broj, 1, "BG-1", "", "RS")
        ' Summary declarations keep their vehicles apart from the JCI's: the same number read
        ' through jci at the next check returns no rows.
        sz.SnimiSpecifikacijuVozila(broj, ds)
        Assert.Equal("BG-1", sz.UcitajSpecifikacijuVozila(broj).SpecifikacijaVozila(0).RegBroj)
        Assert.Equal(0, jci.UcitajSpecifikacijuVozila(broj).SpecifikacijaVozila.Count)
        sz.ObrisiStavkuSpecifikacijeVozila(broj, 1)
        Assert.Equal(0, sz.UcitajSpecifikacijuVozila(broj).SpecifikacijaVozila.Count)
    End Sub

    <Fact>
    Public Sub DCV_SnimiUcitajBrojZaDeklaraciju()
        Dim dd As New clsDCVData
        Dim broj = Snimljena(1).BrojDokumenta
        ' BrojOriginalDokumenta links the DCV to the saved declaration, and
        ' UcitajBrojDCVZaDeklaraciju searches by that link.
        Dim dcv As New clsDCV With {.BrojOriginalDokumenta = broj, .Datum = Date.Today, .Opis = "DCV"}
        dcv.DCVBIS.Add(New clsDCVBIS With {.RedniBroj = 1, .RUB11A1 = 100D})
        dcv.DCVBIS.Add(New clsDCVBIS With {.RedniBroj = 2, .RUB11A1 = 50D})
        dd.SnimiDCV(dcv)
        ' SnimiDCV fills dcv.BrojDokumenta, and the lookup by declaration number returns it. An
        ' unknown number returns Nothing.
        Assert.Equal(dcv.BrojDokumenta, dd.UcitajBrojDCVZaDeklaraciju(broj))
        Assert.Null(dd.UcitajBrojDCVZaDeklaraciju("nema"))

        ' Druga snimanja menjaju zaglavlje i brisu stavke preko broja stavki.
        dcv.Opis = "DCV izmena"
        ' Drops the entry with RUB11A1 50, so the resave must delete its row and keep only the
        ' entry with 100.
        dcv.DCVBIS.RemoveAt(1)
        dd.SnimiDCV(dcv)
        Dim ds = dd.UcitajDCV(dcv.BrojDokumenta)
        Assert.Equal("DCV izmena", ds.DCV(0).Opis)
        Assert.Equal(100D, ds.DCVBIS(0).RUB11A1)
        Assert.Equal(1, ds.DCVBIS.Count)
    End Sub

    <Fact>
    Public Sub SpisakPosiljke_SnimiUcitajBrojObrisi()
        Dim sp As New clsSpisakPosiljkeData
        Dim d = Snimljena(1)
        Dim lista As New SpisakPosiljkeCollection
        lista.Add(New clsSpisakPosiljke With {.RedniBroj = 1, .BrojOriginalDokumenta = d.BrojDokumenta, .Datum = Date.Today, .RUB1P1 = "Posiljka"})
        sp.SnimiSpisakPosiljke(lista)
        ' The save writes the assigned number into the list entry itself, and the number is then
        ' found again by the declaration it was made from.
        Dim broj = lista(0).BrojDokumenta
        Assert.NotEqual("", broj)
        Assert.Equal(broj, sp.UcitajBrojSPZaDeklaraciju(d.BrojDokumenta))
        Assert.Equal("Posiljka", sp.UcitajSpisakPosiljke(broj).SpisakPosiljke(0).RUB1P1)

        ' Brisanje vraca novu Izmenu deklaracije od koje je spisak napravljen.
        Assert.NotEqual(d.Izmena, sp.ObrisiSpisakPosiljke(broj, d.Izmena))
        Assert.Equal(0, sp.UcitajSpisakPosiljke(broj).SpisakPosiljke.Count)
    End Sub

    <Fact>
    Public Sub UnetaNaimenovanja_PretragaIIsprave()
        Dim d = Snimljena(1)
        Dim un As New clsUnetaNaimenovanjaData
        ' A fragment of the description is enough. The result may also hold items of other
        ' declarations, so the next line filters by this declaration's number.
        Dim t = un.UcitajNaimenovanja("acunar")
        ' The tariff code is checked as the stored join of RUB33P1 "8471" and RUB33P2 "30".
        Assert.Single(t.Select("BrojDeklaracije = '" & d.BrojDokumenta & "' AND TarifnaOznaka = '847130'"))
        Assert.Equal("F-1", un.UcitajIsprave(d.BrojDokumenta, 1).Rows(0)("BrojDok"))
    End Sub

    <Fact>
    Public Sub KC_ProveraDostavljenNijeDostavljen()
        Dim kc As New clsKCData
        Dim d = Snimljena(1)
        Assert.True(kc.ProveriDeklaracijuZaKC(d.BrojDokumenta))
        Assert.False(kc.ProveriDeklaracijuZaKC("nema"))
        kc.KCDostavljen(d.BrojDokumenta)
        ' KCStatus goes from 1, set by NovaJCI, to 2 on delivery and back to 1 when the
        ' declaration is marked not delivered.
        Assert.Equal(2, jci.OtvoriJCI(d.BrojDokumenta).Deklaracija(0).KCStatus)
        kc.KCNijeDostavljen(d.BrojDokumenta)
        Assert.Equal(1, jci.OtvoriJCI(d.BrojDokumenta).Deklaracija(0).KCStatus)
    End Sub

    ' Pravila na kojima poslovi stoje.

    <Fact>
    Public Sub DrugoSnimanje_MenjaDeklaracijuIVracaNovuIzmenu()
        ' Three items are saved first; the same object is then changed in three ways before the
        ' second save.
        Dim d = Snimljena(3)
        Dim prva = d.Izmena
        d.Opis = "Izmenjena"
        ' Index 2 is the third item, whose RedniBroj is 3.
        d.Naimenovanja.RemoveAt(2)
        d.Naimenovanja(0).Obracuni(0).Iznos = "99.00"
        ' A new second document for item 1, so its declaration number and item number are set by
        ' hand.
        Dim nova As New clsPrilozeneIsprave With {.BrojDeklaracije = d.BrojDokumenta, .NaimRBr = 1, .RedniBroj = 2, .BrojDok = "UG-1"}
        d.Naimenovanja(0).PrilozeneIsprave.Add(nova)
        ' Saving an object that already has a number updates that declaration instead of creating
        ' another one.
        jci.SnimiDeklaraciju(d)

        Assert.NotEqual(prva, d.Izmena)
        Dim ds = jci.OtvoriJCI(d.BrojDokumenta)
        Assert.Equal("Izmenjena", ds.Deklaracija(0).Opis)
        Assert.Equal(d.Izmena, ds.Deklaracija(0).Izmena)
        Assert.Equal(2, ds.DeklaracijaNaimenovanje.Count)
        ' obracun izbacene stavke odlazi sa njom
        Assert.Equal(2, ds.DeklaracijaObracun.Count)
        ' Only item 1's charge carries the changed amount, compared as the text '99.00'.
        Assert.Single(ds.DeklaracijaObracun.Select("NaimRBr = 1 AND Iznos = '99.00'"))
        ' Item 1 now holds its original document and the new one.
        Assert.Equal(2, ds.NaimPrilozeneIsprave.Select("NaimRBr = 1").Length)
    End Sub

    ''' <summary>
    ''' Counts the rows of a child table by BrojDeklaracije. The table name and number are pasted
    ''' into the SQL text, so only literal table names and saved numbers are passed in.
    ''' </summary>
    Private Function Dece(ByVal tabela As String, ByVal broj As String) As Integer
        Return CInt(Sql("SELECT COUNT(*) FROM " & tabela & " WHERE BrojDeklaracije = '" & broj & "'"))
    End Function

    ' Brisanje deklaracije i sazete deklaracije iz pregleda odnosi i sve njihove redove.
    <Fact>
    Public Sub ObrisiDeklaracijuISazetu_BriseIStavkeIspraveIVozila()
        Dim d = Snimljena(2)
        Dim isprave As New DSSpecifikacijaIsprava
        ' A document specification row for item 2, so deleting the declaration must reach this
        ' table as well.
        isprave.SpecifikacijaIsprava.AddSpecifikacijaIspravaRow(d.BrojDokumenta, 2, 1, "10010", "N380", "F-2", "2026", 1, 1D, 1, "M")
        jci.SnimiSpecifikacijuIsprava(isprave)
        Dim vozila As New DSSpecifikacijaVozila
        vozila.SpecifikacijaVozila.AddSpecifikacijaVozilaRow(d.BrojDokumenta, 1, "BG-1", "BG-P1", "RS")
        jci.SnimiSpecifikacijuVozila(d.BrojDokumenta, vozila)
        Dim sz As New clsSazetaData
        Dim sd As New clsSazetaDeklaracija With {.Opis = "SD", .Postupak = 1, .Datum = Date.Today}
        sd.Naimenovanja.Add(New clsSazetaNaimenovanje With {.RedniBroj = 1, .RUB8P1 = "Paketi"})
        sz.SnimiSazetuDeklaraciju(sd)
        ' The same vehicle set is saved under the summary's number, and it is checked later in
        ' SpecifikacijaVozilaSD.
        sz.SnimiSpecifikacijuVozila(sd.BrojDokumenta, vozila)

        Dim pregled As New clsPregledDokumenataData
        pregled.ObrisiDeklaraciju(d.BrojDokumenta)
        pregled.ObrisiSazetuDeklaraciju(sd.BrojDokumenta)
        ' Every child table of the JCI, including both specifications, must be empty for the
        ' deleted number.
        For Each t In {"DeklaracijaNaimenovanje", "DeklaracijaObracun", "NaimPrilozeneIsprave", "SpecifikacijaIsprava", "SpecifikacijaVozila"}
            Assert.Equal(0, Dece(t, d.BrojDokumenta))
        Next
        Assert.Equal(0, Dece("SazetaDeklaracijaNaimenovanje", sd.BrojDokumenta))
        Assert.Equal(0, Dece("SpecifikacijaVozilaSD", sd.BrojDokumenta))
    End Sub

    ' Nova sazeta deklaracija dobija dan unosa, pa se ucitana ponovo snima.
    <Fact>
    Public Sub SazetaDeklaracija_NovaDobijaDanUnosa()
        Dim sz As New clsSazetaData
        Dim sd As New clsSazetaDeklaracija With {.Opis = "Bez datuma", .Postupak = 1}
        sz.SnimiSazetuDeklaraciju(sd)
        ' The stored date is copied back onto sd before the resave.
        sd.Datum = sz.UcitajSazetuDeklaraciju(sd.BrojDokumenta).SazetaDeklaracija(0).Datum
        ' Compared by .Date because the stored value may carry a time of day.
        Assert.Equal(Date.Today, sd.Datum.Date)
        sz.SnimiSazetuDeklaraciju(sd)
    End Sub

    ' Vozilo bez prikolice i red specifikacije isprava bez MRN (kako ga upise ERP) se snimaju i ponovo snimaju.
    <Fact>
    Public Sub PraznaOpcionaPolja_VoziloBezPrikoliceIspravaBezMRN()
        Dim broj = Snimljena(1).BrojDokumenta
        Dim vozila As New DSSpecifikacijaVozila
        vozila.SpecifikacijaVozila.AddSpecifikacijaVozilaRow(broj, 1, "BG-1", Nothing, "RS")
        jci.SnimiSpecifikacijuVozila(broj, vozila)
        ' What was loaded is saved straight back, so the empty optional column makes a round trip.
        jci.SnimiSpecifikacijuVozila(broj, jci.UcitajSpecifikacijuVozila(broj))
        Dim sz As New clsSazetaData
        Dim sd As New clsSazetaDeklaracija With {.Opis = "SD", .Postupak = 1, .Datum = Date.Today}
        sz.SnimiSazetuDeklaraciju(sd)
        sz.SnimiSpecifikacijuVozila(sd.BrojDokumenta, vozila)

        ' Inserted directly without an MRN column, so the row starts with no MRN value.
        Sql("INSERT INTO SpecifikacijaIsprava (BrojDeklaracije, RBNaimenovanje, RedniBroj, CarinskaIspostava, VrstaIsprave, BrojIsprave, Godina, Naimenovanje, BrutoMasa, BrojKoleta) " &
            "VALUES ('" & broj & "', 1, 1, '10010', 'N380', 'F-1', '2026', 1, 2.5, 1)")
        jci.SnimiSpecifikacijuIsprava(jci.UcitajSpecifikacijuIsprava(broj, 1))
        ' CStr throws on DBNull, so this passes only if the resave stored an empty string in MRN.
        Assert.Equal("", CStr(Sql("SELECT MRN FROM SpecifikacijaIsprava WHERE BrojDeklaracije = '" & broj & "'")))
    End Sub

    <Fact>
    Public Sub DemoVerzija_SnimaSamoPrvih10Stavki()
        ' The test depends on demo mode being on; if it is off, the test stops here.
        Assert.True(GeneralFunctions.DemoVerzija)
        ' Twelve items are saved and ten are kept. Each item has one document, so the documents
        ' also stop at ten.
        Dim d = Snimljena(12)
        Dim ds = jci.OtvoriJCI(d.BrojDokumenta)
        Assert.Equal(10, ds.DeklaracijaNaimenovanje.Count)
        Assert.Equal(10, ds.NaimPrilozeneIsprave.Count)
    End Sub

    ' Gornji datum pregleda sa vremenom (kao iz DateTimePicker-a) obuhvata ceo taj dan.
    <Fact>
    Public Sub PregledDokumenata_GornjiDatumSaVremenom()
        ' The row is stored at 18:00 on 1 July 2032.
        Sql("INSERT INTO Deklaracija (BrojDokumenta, KorisnikID, TipDokumenta, Datum, NAP) VALUES ('PV-1', 'p', 1, '2032-07-01 18:00:00.000', 1)")
        Dim pregled As New clsPregledDokumenataData
        Dim dan As New Date(2032, 7, 1), [do] As New Date(2032, 7, 1, 10, 30, 0)
        ' The upper bound of 10:30 on the same day is earlier than the row's 18:00, yet the row is
        ' returned, so the upper date covers the whole day.
        Assert.Equal("PV-1", CStr(pregled.UcitajDokumenta(New ArrayList({1}), 1, dan, [do], 1, "").Rows(0)("Broj")))
        ' The NAP overview applies the same rule to its upper date.
        Assert.Equal("PV-1", CStr(pregled.UcitajDeklaracijeNAP(1000, dan, [do], 1, "").Rows(0)("Broj")))
    End Sub

    <Fact>
    Public Sub Snimi_BezServeraJavljaGreskuVeze()
        Dim sz As New clsSazetaData, sp As New clsSpisakPosiljkeData, pregled As New clsPregledDokumenataData
        ' Each delegate is handed to NalogPrevozneIspraveTests.BezServera together with Baza. As
        ' the test name says, every listed call must report a connection error.
        NalogPrevozneIspraveTests.BezServera(Baza,
            Sub() jci.InsertNaimenovanje(New clsNaimenovanje, Nothing), Sub() jci.ObrisiNaimenovanje(New clsNaimenovanje, Nothing),
            Sub() jci.ObrisiIspravu(1, "x", 1), Sub() sz.DodajSazetaNaimenovanje(New clsSazetaNaimenovanje, Nothing),
            Sub() sz.ObrisiNaimenovanje(New clsSazetaNaimenovanje, Nothing),
            Sub() sp.SnimiSpisakPosiljke(New SpisakPosiljkeCollection), Sub() sp.ObrisiSpisakPosiljke("x", Nothing),
            Sub() pregled.SnimiNapomenuZaDokument("x", 1, ""), Sub() pregled.SnimiOpisZaDokument("x", 1, "", ""),
            Sub() pregled.SnimiDatumZaKC("x", Date.Today), Sub() pregled.SnimiOpisZaNalogSS("x", "", ""),
            Sub() pregled.ObrisiDeklaraciju("x"), Sub() pregled.ObrisiSazetuDeklaraciju("x"), Sub() pregled.ObrisiCIM("x"),
            Sub() pregled.ObrisiCMR("x"), Sub() pregled.ObrisiEUR("x"), Sub() pregled.ObrisiAWB("x"), Sub() pregled.ObrisiFBL("x"),
            Sub() pregled.ObrisiCT2("x"), Sub() pregled.UpisiCarinskuOznaku("x", "1", "", Date.Today))
    End Sub

End Class
