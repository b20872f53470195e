''' <summary>
''' Tests clsERPData's order paths against the database shared by the Baza collection. NoviNalogSS
''' builds and saves a commercial SS order, and the tests check it through direct SQL counts, the
''' XML returned by the Daj methods and the ERP list views. Most tests use their own org-unit code
''' (OJ-N, OJ-Z, OJ-M and so on), so lists filtered by unit return only that test's orders. The
''' tests also cover customs-clearance orders with recipients, contracts with their child tables,
''' and the connection error when no server is reachable.
''' </summary>
<Collection("Baza")>
Public Class ERPNaloziTests
    Inherits BazaTest

    ''' <summary>
    ''' xUnit creates a new instance of the test class for each test, so each test gets its own
    ''' clsERPData.
    ''' </summary>
    Private ReadOnly ERP As New clsERPData

    Public Sub New(ByVal baza As StandIn)
        MyBase.New(baza)
    End Sub

    ''' <summary>A commercial SS order as the ERP sends it: no number yet, two documents, a vehicle, a specification row.</summary>
    Private Function NoviNalogSS(ByVal oj As String, Optional ByVal broj As String = "") As DSNalogSSKomERP
        Dim ds As New DSNalogSSKomERP
        Dim red = ds.NalogSS.NewNalogSSRow()
        ' With the default empty broj, the header and all child rows go in without a number, and
        ' saving must assign one. The first test checks that no child row is left under the empty
        ' key.
        red.BrojNaloga = broj
        red.TipNaloga = 1
        red.OJKom = oj
        red.OJCar = oj
        red.OJIzvrs = oj
        red.UvoznikNaziv = "Uvoznik"
        NalogSSTests.Popuni(red)
        ds.NalogSS.AddNalogSSRow(red)
        ' Child rows are keyed by the same broj as the header, so they can follow the header when
        ' it gets a number.
        ds.NalogSSIsprave.AddNalogSSIspraveRow(broj, 1, "380", "F-1", "")
        ds.NalogSSIsprave.AddNalogSSIspraveRow(broj, 2, "380", "F-2", "")
        ds.SpecVozilaNalogSS.AddSpecVozilaNalogSSRow(broj, 1, "BG-1", "", "RS")
        ds.SpecIspravaNalogSS.AddSpecIspravaNalogSSRow(broj, 1, "10", "380", "1", "24", 1, 5D, 2)
        ' The order is saved here, before it is returned, so callers read the assigned number from
        ' ds.NalogSS(0).
        ERP.SnimiNalogKomercijala(ds)
        Return ds
    End Function

    <Fact>
    Public Sub SnimiNalogKomercijala_NoviNalogDobijaBrojISviRedoviGaNose()
        Dim ds = NoviNalogSS("OJ-N")
        Dim broj = ds.NalogSS(0).BrojNaloga
        Assert.False(String.IsNullOrEmpty(broj))
        Assert.Equal(2, CInt(Sql("SELECT COUNT(*) FROM NalogSSIsprave WHERE BrojNaloga = '" & broj & "'")))
        ' This checks that the save moved the documents to the new number instead of also storing
        ' copies under the empty key.
        Assert.Equal(0, CInt(Sql("SELECT COUNT(*) FROM NalogSSIsprave WHERE BrojNaloga = ''")))
        Assert.Equal(1, CInt(Sql("SELECT COUNT(*) FROM SpecVozilaNalogSS WHERE BrojNaloga = '" & broj & "'")))
        Assert.Equal(1, CInt(Sql("SELECT COUNT(*) FROM SpecIspravaNalogSS WHERE BrojNaloga = '" & broj & "'")))
        ' The XML export must carry the second document too, not just the first.
        Dim xml = ERP.DajNalogSSKom(broj)
        Assert.Contains("<BrojIsprave>F-2</BrojIsprave>", xml)
        ' A second order in the same unit must get a different number, so numbering does not
        ' simply repeat for a unit.
        Assert.NotEqual(broj, NoviNalogSS("OJ-N").NalogSS(0).BrojNaloga)
    End Sub

    ' Nalog iz ERP-a nema ERPStatus, BrojJCI, NaTockovima ni BrojPrijaveVozila; ucitan se ponovo snima.
    <Fact>
    Public Sub NalogSSIzERPa_UcitanSePonovoSnima()
        Dim broj = NoviNalogSS("OJ-Z").NalogSS(0).BrojNaloga
        Dim podaci As New clsNalogSSData
        ' The order goes through a full load and save in clsNalogSSData, a different class from
        ' the ERP one that created it.
        podaci.SnimiNalogKomercijala(podaci.UcitajNalog(broj))
        ' After the re-save, BrojJCI is expected to hold an empty string.
        Assert.Equal("", CStr(Sql("SELECT BrojJCI FROM NalogSS WHERE BrojNaloga = '" & broj & "'")))
    End Sub

    <Fact>
    Public Sub DajNalogSSMaxBroj_NajveciBrojKomercijalnogNaloga()
        ' The order numbers are given explicitly, so saving keeps them instead of assigning new
        ' ones.
        NoviNalogSS("OJ-M", "SS-249000017")
        NoviNalogSS("OJ-M", "SS-249000003")
        ' The expected 9000017 is the last seven digits of SS-249000017, the larger of the two
        ' numbers saved.
        Assert.Equal(9000017, ERP.DajNalogSSMaxBroj())
    End Sub

    <Fact>
    Public Sub ListeNalogaSS_ObelezeniPoStranama_PotvrdaSlanjaIhSkida()
        Dim broj = NoviNalogSS("OJ-L").NalogSS(0).BrojNaloga
        ' A newly saved order is not in the commercial list until ObeleziNalogSSZaERP marks it.
        Assert.Equal(0, ERP.DajListuNalogaSSKomERP("OJ-L").vNalogSS.Count)
        ERP.ObeleziNalogSSZaERP(broj)
        Assert.Equal(broj, ERP.DajListuNalogaSSKomERP("OJ-L").vNalogSS(0).Broj)
        ' With TipNaloga 1 the marked order is not in the customs list. Setting TipNaloga to 2
        ' directly makes it appear there and in the executor list.
        Assert.Equal(0, ERP.DajListuNalogaSSCarERP("OJ-L").vNalogSS.Count)
        Sql("UPDATE NalogSS SET TipNaloga = 2 WHERE BrojNaloga = '" & broj & "'")
        Assert.Equal(1, ERP.DajListuNalogaSSCarERP("OJ-L").vNalogSS.Count)
        Assert.Equal(1, ERP.DajListuNalogaSSIzvrsERP("OJ-L").vNalogSS.Count)
        ' Confirming the send takes the order back out of the executor list.
        ERP.PotvrdiSlanjeNalogaSS(broj)
        Assert.Equal(0, ERP.DajListuNalogaSSIzvrsERP("OJ-L").vNalogSS.Count)
    End Sub

    <Fact>
    Public Sub AzurirajNalogCarinskiIIzvrsilac_PrimedbeIzERPa_PregledVracaAzuriranERP()
        Dim broj = NoviNalogSS("OJ-P").NalogSS(0).BrojNaloga
        Dim car As New DSNalogSSCarERP
        ' Each remark dataset holds only the order number and one remark, so the update touches
        ' existing orders by number.
        car.NalogSS.AddNalogSSRow(broj, "carina")
        ERP.AzurirajNalogCarinski(car)
        Dim izvrs As New DSNalogSSIzvrsERP
        izvrs.NalogSS.AddNalogSSRow(broj, "izvrsilac")
        ERP.AzurirajNalogIzvrsilac(izvrs)
        Assert.Contains("<PrimedbaCR>carina</PrimedbaCR>", ERP.DajNalogSSCar(broj))
        Assert.Contains("<PrimedbaIzvrsilac>izvrsilac</PrimedbaIzvrsilac>", ERP.DajNalogSSIzvrs(broj))
        ' The remark updates leave AzuriranERP set, and OznaciPregledanNalogSS clears it again.
        Assert.True(CBool(Sql("SELECT AzuriranERP FROM NalogSS WHERE BrojNaloga = '" & broj & "'")))
        ERP.OznaciPregledanNalogSS(broj)
        Assert.False(CBool(Sql("SELECT AzuriranERP FROM NalogSS WHERE BrojNaloga = '" & broj & "'")))
    End Sub

    <Fact>
    Public Sub StornirajIPotvrdiNalogSS_MenjajuStatusNaloga()
        Dim broj = NoviNalogSS("OJ-S").NalogSS(0).BrojNaloga
        ' The lambda queries again on each call, so every assertion sees the status after the
        ' preceding call.
        Dim status = Function() CInt(Sql("SELECT StatusNaloga FROM NalogSS WHERE BrojNaloga = '" & broj & "'"))
        ' Storniraj leaves status 2 and Potvrdi leaves 1. The ERP variants are expected to leave
        ' the same values.
        ERP.StornirajNalogSS(broj)
        Assert.Equal(2, status())
        ERP.PotvrdiNalogSS(broj)
        Assert.Equal(1, status())
        ERP.StornirajNalogSSERP(broj)
        Assert.Equal(2, status())
        ERP.PotvrdiNalogSSERP(broj)
        Assert.Equal(1, status())
    End Sub

    <Fact>
    Public Sub SnimiNalog_NoviNalogDobijaIDStavkeGaNose_PrimaociIListaZaERP()
        Dim ds As New DSNalogCarinjenjeERP
        Dim red = ds.NalogCarinjenje.NewNalogCarinjenjeRow()
        ' Both the header and its items start with an empty NalogID, and SnimiNalog writes the
        ' generated ID back into ds.
        red.NalogID = ""
        red.TipNaloga = 1
        red.NazivFirme = "Firma"
        NalogSSTests.Popuni(red)
        ds.NalogCarinjenje.AddNalogCarinjenjeRow(red)
        For rb = 1 To 2
            Dim s = ds.NalogCarinjenjeStavka.NewNalogCarinjenjeStavkaRow()
            s.NalogID = ""
            s.RedniBroj = rb
            s.BrojFakture = "F-" & rb
            NalogSSTests.Popuni(s)
            ds.NalogCarinjenjeStavka.AddNalogCarinjenjeStavkaRow(s)
        Next
        ERP.SnimiNalog(ds)
        Dim id = ds.NalogCarinjenje(0).NalogID
        Assert.False(String.IsNullOrEmpty(id))
        Assert.Equal(2, CInt(Sql("SELECT COUNT(*) FROM NalogCarinjenjeStavka WHERE NalogID = '" & id & "'")))

        ' The unit row is inserted before the recipient is saved, so vERPPrimalac has a unit to
        ' return for it.
        Sql("INSERT INTO OrgJed (OrgJedID, Naziv, Mesto) VALUES ('OJ-C', 'Carinarnica', 'Beograd')")
        ERP.SnimiPrimaocaZaNalog(id, "OJ-C")
        Dim primaoci = ERP.UcitajPrimaoceZaNalog(id)
        Assert.Equal("OJ-C", primaoci.vERPPrimalac(0).OrgJedID)
        Dim xml = ERP.DajNalog(id)
        Assert.Contains("<BrojFakture>F-2</BrojFakture>", xml)
        Assert.Contains("<ERPNalogPrimalac>", xml)

        ' The order only appears in the ERP list once ERPStatus is set to 1 directly, and
        ' PotvrdiSlanjeNaloga removes it again.
        Assert.False(ERP.DajListuNalogaERP().vNalogCarinjenje.Select("Broj = '" & id & "'").Length > 0)
        Sql("UPDATE NalogCarinjenje SET ERPStatus = 1 WHERE NalogID = '" & id & "'")
        Assert.True(ERP.DajListuNalogaERP().vNalogCarinjenje.Select("Broj = '" & id & "'").Length > 0)
        ERP.PotvrdiSlanjeNaloga(id)
        Assert.False(ERP.DajListuNalogaERP().vNalogCarinjenje.Select("Broj = '" & id & "'").Length > 0)
    End Sub

    <Fact>
    Public Sub SnimiUgovor_StavkeSamoZaGranicni_ObrisiUgovorBriseSve()
        Dim ds As New DSUgovorERP
        Dim u = ds.Ugovor.NewUgovorRow()
        u.UgovorID = 77
        u.BrojUgovora = "U-77"
        ' With Granicni "G", all four child tables are saved. After switching to "N" and saving
        ' again, UgovorCene is emptied but the contract row stays.
        u.Granicni = "G"
        NalogSSTests.Popuni(u)
        ' These two columns are set to NULL before the row is added, so the save must accept
        ' missing values there.
        u.SetDatumVazenjaNull()
        u.SetAneksUgovoraIDNull()
        ds.Ugovor.AddUgovorRow(u)
        ds.UgovorCene.AddUgovorCeneRow(77, "U1", "Usluga", 10D)
        ds.Ugovor_OrgJed.AddUgovor_OrgJedRow(77, "OJ-U", "Jedinica", True)
        ds.Ugovor_VrstaUsluge.AddUgovor_VrstaUslugeRow(77, "V1", "Vrsta")
        ds.UgovorenaKamata.AddUgovorenaKamataRow(77, 1, 0, 30, 1.5D)
        ERP.SnimiUgovor(ds)
        Dim broj = Function(t As String) CInt(Sql("SELECT COUNT(*) FROM " & t & " WHERE UgovorID = 77"))
        Assert.Equal("U-77", CStr(Sql("SELECT BrojUgovora FROM Ugovor WHERE UgovorID = 77")))
        For Each t In {"UgovorCene", "Ugovor_OrgJed", "Ugovor_VrstaUsluge", "UgovorenaKamata"}
            Assert.Equal(1, broj(t))
        Next
        ' The fourth argument of the interest row, 30, is expected back from the DO column.
        Assert.Equal(30, CInt(Sql("SELECT DO FROM UgovorenaKamata WHERE UgovorID = 77")))

        ds.Ugovor(0).Granicni = "N"
        ERP.SnimiUgovor(ds)
        Assert.Equal(0, broj("UgovorCene"))
        Assert.Equal(1, broj("Ugovor"))
        ' ObrisiUgovor removes the contract row that was kept through the "N" save.
        ERP.ObrisiUgovor(77)
        Assert.Equal(0, broj("Ugovor"))
    End Sub

    <Fact>
    Public Sub UcitajOrgJedinice_SveJedinice()
        Sql("INSERT INTO OrgJed (OrgJedID, Naziv, Mesto, VerID) VALUES ('OJ-U1', 'Prva', 'Nis', 4)")
        ' VerID 4 is inserted directly and must come back unchanged through UcitajOrgJedinice.
        Dim red = ERP.UcitajOrgJedinice().OrgJed.FindByOrgJedID("OJ-U1")
        Assert.Equal("Prva", red.Naziv)
        Assert.Equal(4, red.VerID)
    End Sub

    ' Baza nedostupna: greska veze stize do pozivaoca, ne NullReferenceException iz Rollback.
    <Fact>
    Public Sub BazaNedostupna_GreskaVezeStizeDoPozivaoca()
        ' Each write that opens a transaction on the order side is passed as its own lambda, and
        ' empty datasets are enough for the dataset saves.
        NalogPrevozneIspraveTests.BezServera(Baza, Sub() ERP.StornirajNalogSS("X"), Sub() ERP.PotvrdiNalogSS("X"), Sub() ERP.OznaciPregledanNalogSS("X"),
                    Sub() ERP.StornirajNalogSSERP("X"), Sub() ERP.PotvrdiNalogSSERP("X"), Sub() ERP.SnimiNalog(New DSNalogCarinjenjeERP),
                    Sub() ERP.SnimiPrimaocaZaNalog("X", "OJ"), Sub() ERP.SnimiNalogKomercijala(New DSNalogSSKomERP),
                    Sub() ERP.AzurirajNalogCarinski(New DSNalogSSCarERP), Sub() ERP.AzurirajNalogIzvrsilac(New DSNalogSSIzvrsERP))
    End Sub
End Class
