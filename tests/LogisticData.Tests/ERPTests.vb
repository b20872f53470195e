''' <summary>
''' Tests how clsERPData imports master data and declarations from the ERP and exports them back:
''' org units with versions, users, the blacklist, full and summary declarations, DCV rows, document
''' recipients and the ERP document list. Red and Deklaracija build typed rows shaped like ERP
''' input. Results are checked by SQL and by reading the DajDeklaraciju or DajSazetuDeklaraciju XML
''' into a new typed dataset. Several tests save the same dataset twice, so the second save has to
''' update a document that already exists rather than add a duplicate.
''' </summary>
<Collection("Baza")>
Public Class ERPTests
    Inherits BazaTest

    Private ReadOnly ERP As New clsERPData

    Public Sub New(ByVal baza As StandIn)
        MyBase.New(baza)
    End Sub

    ''' <summary>Fills every empty column; rowversions get eight zero bytes.</summary>
    Private Shared Function Red(Of T As DataRow)(ByVal r As T) As T
        ' Only byte-array columns that are still null get a new 8-byte array, and columns the
        ' caller already set keep their value.
        For Each k As DataColumn In r.Table.Columns
            If r.IsNull(k) AndAlso k.DataType Is GetType(Byte()) Then r(k) = New Byte(7) {}
        Next
        NalogSSTests.Popuni(r)
        ' The row is added to its own table here, so callers must set its key fields before
        ' calling Red. With a primary key, a duplicate key makes Rows.Add throw.
        r.Table.Rows.Add(r)
        Return r
    End Function

    ''' <summary>A declaration as the ERP sends it: header, two items, a duty line, a document, a vehicle.</summary>
    Private Shared Function Deklaracija(ByVal broj As String) As DSDeklaracijaERP
        Dim ds As New DSDeklaracijaERP
        Dim d = ds.Deklaracija.NewDeklaracijaRow()
        d.BrojDokumenta = broj
        d.VrstaDokumentaID = 1
        d.Opis = "Uvoz"
        Red(d)
        ' Items are keyed by declaration number and RedniBroj, the same pair that
        ' FindByBrojDeklaracijeRedniBroj looks up later.
        For rb = 1 To 2
            Dim n = ds.DeklaracijaNaimenovanje.NewDeklaracijaNaimenovanjeRow()
            n.BrojDeklaracije = broj
            n.RedniBroj = rb
            n.RUB31P2 = "Roba " & rb
            Red(n)
        Next
        Dim o = ds.DeklaracijaObracun.NewDeklaracijaObracunRow()
        ' The duty line and the attached document both point at item 1 through NaimRBr.
        o.BrojDeklaracije = broj : o.NaimRBr = 1 : o.RedniBroj = 1 : o.Vrsta = "10"
        Red(o)
        Dim p = ds.NaimPrilozeneIsprave.NewNaimPrilozeneIspraveRow()
        p.BrojDeklaracije = broj : p.NaimRBr = 1 : p.RedniBroj = 1 : p.BrojDok = "F-1"
        Red(p)
        Dim v = ds.SpecifikacijaVozila.NewSpecifikacijaVozilaRow()
        v.BrojDeklaracije = broj : v.RedniBroj = 1 : v.RegBroj = "BG-1"
        Red(v)
        Return ds
    End Function

    <Fact>
    Public Sub SnimiOrgJed_VaziSnimaOstaleBrise_DajOrgJedMaxVerziju()
        ' prazna tabela, kao na novoj instalaciji: pocetna verzija je 0
        Sql("DELETE FROM OrgJed")
        ' With OrgJed emptied, the maximum version is expected to be 0 rather than an error or
        ' null.
        Assert.Equal(0, ERP.DajOrgJedMaxVerziju())
        Dim ds As New DSOrgJed
        ' The sixth argument is the version, 7 and 8, so the maximum after saving is 8.
        ds.OrgJed.AddOrgJedRow("OJ-E1", "Prva", "Beograd", "", False, 7, True)
        ds.OrgJed.AddOrgJedRow("OJ-E2", "Druga", "Nis", "", False, 8, True)
        ERP.SnimiOrgJed(ds)
        Assert.Equal(8, ERP.DajOrgJedMaxVerziju())
        ' Saving OJ-E2 with Vazi False removes it, and the maximum drops to 7, so the maximum is
        ' taken from the stored rows.
        ds.OrgJed.FindByOrgJedID("OJ-E2").Vazi = False
        ERP.SnimiOrgJed(ds)
        Assert.Null(ERP.UcitajOrgJedinice().OrgJed.FindByOrgJedID("OJ-E2"))
        Assert.Equal(7, ERP.DajOrgJedMaxVerziju())
    End Sub

    <Fact>
    Public Sub SnimiKorisnike_SnimaPoslateBriseOstale()
        Dim ds As New DSKorisnik
        ds.vKorisnik.AddvKorisnikRow("K-E1", "OJ", "Ana", "A", "ana", "x", 1, "", "", "", "Ana A")
        ' The second ID contains a single quote, and the test expects that user to survive both
        ' saves.
        ds.vKorisnik.AddvKorisnikRow("K-E'2", "OJ", "Ivo", "I", "ivo", "y", 1, "", "", "", "Ivo I")
        ERP.SnimiKorisnike(ds)
        ' The row is removed from the table rather than marked deleted. The second save therefore
        ' has no record of K-E1, yet K-E1 must still disappear from the database.
        ds.vKorisnik.RemovevKorisnikRow(ds.vKorisnik(0))
        ERP.SnimiKorisnike(ds)
        ' The LIKE filter limits the check to this test's users, so users saved by other tests do
        ' not affect the count.
        Assert.Equal("K-E'2", CStr(Sql("SELECT KorisnikID FROM Korisnik WHERE KorisnikID LIKE 'K-E%'")))
        Assert.Equal(1, CInt(Sql("SELECT COUNT(*) FROM Korisnik WHERE KorisnikID LIKE 'K-E%'")))
    End Sub

    <Fact>
    Public Sub SnimiCrnuListu_ZamenjujeCeluListu()
        Dim ds As New DSCrnaLista
        ds.CrnaLista.AddCrnaListaRow("100", "Prvi", "", 1)
        ds.CrnaLista.AddCrnaListaRow("200", "Drugi", "", 1)
        ERP.SnimiCrnuListu(ds)
        ds.CrnaLista.RemoveCrnaListaRow(ds.CrnaLista(0))
        ERP.SnimiCrnuListu(ds)
        ' Both the PIB check and the count run over the whole table, so the save must replace
        ' every stored row with the dataset's rows.
        Assert.Equal("200", CStr(Sql("SELECT PIB FROM CrnaLista")))
        Assert.Equal(1, CInt(Sql("SELECT COUNT(*) FROM CrnaLista")))
    End Sub

    <Fact>
    Public Sub SnimiDeklaraciju_NovaPaIzmenjena_VracaSeIzvozomIsto()
        ERP.SnimiDeklaraciju(Deklaracija("ERP-1"))
        Assert.True(ERP.ProveriDeklaraciju("ERP-1"))
        Assert.False(ERP.ProveriDeklaraciju("ERP-X"))
        ' A newly imported declaration is expected to have ERPStatus 3.
        Assert.Equal(3, CInt(Sql("SELECT ERPStatus FROM Deklaracija WHERE BrojDokumenta = 'ERP-1'")))

        Dim ds As New DSDeklaracijaERP
        ds.ReadXml(New IO.StringReader(ERP.DajDeklaraciju("ERP-1")))
        Assert.Equal("Uvoz", ds.Deklaracija(0).Opis)
        Assert.Equal(2, ds.DeklaracijaNaimenovanje.Count)
        Assert.Equal("Roba 2", ds.DeklaracijaNaimenovanje.FindByBrojDeklaracijeRedniBroj("ERP-1", 2).RUB31P2)
        Assert.Equal("F-1", ds.NaimPrilozeneIsprave(0).BrojDok)
        Assert.Equal("BG-1", ds.SpecifikacijaVozila(0).RegBroj)

        ds.Deklaracija(0).Opis = "Izmena"
        ' Delete followed by AcceptChanges drops the item from ds entirely. The next save
        ' therefore sees one item, with no deleted row left to act on, and the export must still
        ' show just one.
        ds.DeklaracijaNaimenovanje.FindByBrojDeklaracijeRedniBroj("ERP-1", 2).Delete()
        ds.AcceptChanges()
        ERP.SnimiDeklaraciju(ds)
        Dim izvoz As New DSDeklaracijaERP
        izvoz.ReadXml(New IO.StringReader(ERP.DajDeklaraciju("ERP-1")))
        Assert.Equal("Izmena", izvoz.Deklaracija(0).Opis)
        Assert.Equal(1, izvoz.DeklaracijaNaimenovanje.Count)
        Assert.Equal("F-1", izvoz.NaimPrilozeneIsprave(0).BrojDok)
        ' The second save updates the existing header instead of inserting another one.
        Assert.Equal(1, CInt(Sql("SELECT COUNT(*) FROM Deklaracija WHERE BrojDokumenta = 'ERP-1'")))
    End Sub

    <Fact>
    Public Sub ListaDokumenataZaERP_ObelezavanjeIPotvrdaSlanja()
        ERP.SnimiDeklaraciju(Deklaracija("ERP-2"))
        ' Saving twice must not add the declaration to the list, and only ObeleziDokumentZaERP
        ' does that.
        ERP.SnimiDeklaraciju(Deklaracija("ERP-2"))
        Dim uListi = Function() ERP.DajListuDokumenataERP().vDokumentacija.Select("BrojDokumenta = 'ERP-2'").Length
        Assert.Equal(0, uListi())
        ERP.ObeleziDokumentZaERP("ERP-2", 1)
        Assert.Equal(1, uListi())
        ERP.PotvrdiSlanjeDokumenta("ERP-2", 1)
        Assert.Equal(0, uListi())

        ' Izmena is read as a byte array, and passing it to ObeleziDokumentZaERP makes marking
        ' depend on that value.
        Dim izmena = CType(Sql("SELECT Izmena FROM Deklaracija WHERE BrojDokumenta = 'ERP-2'"), Byte())
        ' Marking with the current Izmena value works and returns a different value.
        Dim nova = ERP.ObeleziDokumentZaERP("ERP-2", 1, izmena)
        Assert.Equal(1, uListi())
        Assert.NotEqual(izmena, nova)
        ERP.PotvrdiSlanjeDokumenta("ERP-2", 1)
        ' Marking again with the old value leaves the document out of the list, because the stored
        ' Izmena has since changed.
        ERP.ObeleziDokumentZaERP("ERP-2", 1, izmena)
        Assert.Equal(0, uListi())

        ERP.ObeleziDeklaracijuZaERP("ERP-2")
        Assert.Equal(1, uListi())
        ERP.PotvrdiSlanjeDeklaracije("ERP-2")
        ' Confirming a marked declaration leaves ERPStatus 2.
        Assert.Equal(2, CInt(Sql("SELECT ERPStatus FROM Deklaracija WHERE BrojDokumenta = 'ERP-2'")))

        ' sazeta deklaracija snimljena u programu, obelezena za ERP
        Dim sazeta As New Documents.clsSazetaDeklaracija With {.Opis = "Lokalna", .Postupak = 1}
        ' The summary declaration is saved with no number, and SnimiSazetuDeklaraciju must fill
        ' BrojDokumenta on the object, because the next line uses it.
        Call New clsSazetaData().SnimiSazetuDeklaraciju(sazeta)
        ERP.ObeleziSazetuZaERP(sazeta.BrojDokumenta)
        Assert.Single(ERP.DajListuDokumenataERP().vDokumentacija.Select("BrojDokumenta = '" & sazeta.BrojDokumenta & "'"))
    End Sub

    <Fact>
    Public Sub PrimalacDokumenta_JedanPoDokumentuPremestaSe()
        Sql("INSERT INTO OrgJed (OrgJedID, Naziv, Mesto) VALUES ('OJ-R1', 'Prijem', 'Subotica')")
        ' OJ-X has no OrgJed row, but the save is still expected to go through without an error.
        ERP.SnimiPrimaocaZaDokument("D-7", "OJ-X", 1)
        ' Saving a second recipient for the same document and type replaces the first, so only one
        ' row remains. Its Naziv comes from the OrgJed row inserted above.
        ERP.SnimiPrimaocaZaDokument("D-7", "OJ-R1", 1)
        Dim ds = ERP.UcitajPrimaoceZaDokument("D-7")
        Assert.Equal(1, ds.vERPPrimalac.Count)
        Assert.Equal("Prijem", ds.vERPPrimalac(0).Naziv)
    End Sub

    <Fact>
    Public Sub SnimiSazetuDeklaraciju_NovaPaIzmenjena_IzvozIStatusi()
        Dim ds As New DSSazetaERP
        Dim s = ds.SazetaDeklaracija.NewSazetaDeklaracijaRow()
        s.BrojDokumenta = "SD-1"
        s.Opis = "Sazeta"
        Red(s)
        For rb = 1 To 2
            Dim n = ds.SazetaDeklaracijaNaimenovanje.NewSazetaDeklaracijaNaimenovanjeRow()
            n.BrojDeklaracije = "SD-1" : n.RedniBroj = rb : n.RUB8P1 = "Red " & rb
            Red(n)
            Dim v = ds.SpecifikacijaVozilaSD.NewSpecifikacijaVozilaSDRow()
            v.BrojDeklaracije = "SD-1" : v.RedniBroj = rb : v.RegBroj = "NS-" & rb
            Red(v)
        Next
        ERP.SnimiSazetuDeklaraciju(ds)
        ds.SazetaDeklaracija(0).Opis = "Izmena"
        ds.SazetaDeklaracijaNaimenovanje(1).RUB8P1 = "Drugi"
        ' The second save sends changed rows without AcceptChanges, so the update path receives
        ' rows in the Modified state.
        ERP.SnimiSazetuDeklaraciju(ds)

        Dim izvoz As New DSSazetaERP
        izvoz.ReadXml(New IO.StringReader(ERP.DajSazetuDeklaraciju("SD-1")))
        Assert.Equal("Izmena", izvoz.SazetaDeklaracija(0).Opis)
        Assert.Equal(2, izvoz.SazetaDeklaracijaNaimenovanje.Count)
        Assert.Equal("Drugi", izvoz.SazetaDeklaracijaNaimenovanje.FindByBrojDeklaracijeRedniBroj("SD-1", 2).RUB8P1)
        Assert.Equal(2, izvoz.SpecifikacijaVozilaSD.Count)
        Assert.Equal(1, CInt(Sql("SELECT COUNT(*) FROM SazetaDeklaracija WHERE BrojDokumenta = 'SD-1'")))

        ERP.ObeleziSazetuZaERP("SD-1")
        ' Marking a summary declaration sets ERPStatus to 1, and confirming it sets 2.
        Assert.Equal(1, CInt(Sql("SELECT ERPStatus FROM SazetaDeklaracija WHERE BrojDokumenta = 'SD-1'")))
        ERP.PotvrdiSlanjeSazete("SD-1")
        Assert.Equal(2, CInt(Sql("SELECT ERPStatus FROM SazetaDeklaracija WHERE BrojDokumenta = 'SD-1'")))
    End Sub

    ' Svaki DCV se skracuje na broj svojih redova DCVBIS, kod izmene i kod nove deklaracije.
    <Fact>
    Public Sub SnimiDeklaraciju_DCVBISSeSkracujePoSvomDCV()
        Dim ds = Deklaracija("ERP-3")
        For Each broj In {"DCV-A", "DCV-B"}
            Dim d = ds.DCV.NewDCVRow()
            ' ID is Count + 1, taken before the row is added, which gives 1 for DCV-A and 2 for
            ' DCV-B.
            d.ID = ds.DCV.Count + 1 : d.BrojDokumenta = broj : d.BrojOriginalDokumenta = "ERP-3"
            Red(d)
            For rb = 1 To 2
                Dim b = ds.DCVBIS.NewDCVBISRow()
                b.BrojDokumenta = broj : b.RedniBroj = rb
                Red(b)
            Next
        Next
        ERP.SnimiDeklaraciju(ds)
        Dim redova = Function(broj As String) CInt(Sql("SELECT COUNT(*) FROM DCVBIS WHERE BrojDokumenta = '" & broj & "'"))
        ds.DCVBIS.FindByBrojDokumentaRedniBroj("DCV-A", 2).Delete()
        ds.AcceptChanges()
        ERP.SnimiDeklaraciju(ds)
        ' Only DCV-A loses a row, so trimming is done per DCV number and not for the whole
        ' declaration.
        Assert.Equal({1, 2}, {redova("DCV-A"), redova("DCV-B")})

        ' Deleting the header makes the next save import the declaration as new. DCV-B is then
        ' trimmed the same way, and DCV-A keeps its one row.
        Sql("DELETE Deklaracija WHERE BrojDokumenta = 'ERP-3'")
        ds.DCVBIS.FindByBrojDokumentaRedniBroj("DCV-B", 2).Delete()
        ds.AcceptChanges()
        ERP.SnimiDeklaraciju(ds)
        Assert.Equal({1, 1}, {redova("DCV-A"), redova("DCV-B")})
    End Sub

    ' Baza nedostupna: greska veze stize do pozivaoca, ne NullReferenceException iz Rollback.
    <Fact>
    Public Sub BazaNedostupna_GreskaVezeStizeDoPozivaoca()
        ' Each user, blacklist, marking and recipient write is passed as its own lambda, together
        ' with both overloads of ObeleziDokumentZaERP.
        NalogPrevozneIspraveTests.BezServera(Baza, Sub() ERP.SnimiKorisnike(New DSKorisnik), Sub() ERP.SnimiCrnuListu(New DSCrnaLista), Sub() ERP.PotvrdiSlanjeDokumenta("X", 1),
                    Sub() ERP.ObeleziDokumentZaERP("X", 1, Nothing), Sub() ERP.ObeleziDokumentZaERP("X", 1), Sub() ERP.ObeleziNalogSSZaERP("X"),
                    Sub() ERP.SnimiPrimaocaZaDokument("X", "OJ", 1), Sub() ERP.ObeleziDeklaracijuZaERP("X"))
    End Sub
End Class
