''' <summary>
''' Kursne liste, garancije, ugovori, komintenti i crna lista, kroz stand-in.
''' </summary>
<Collection("Baza")>
Public Class KursnaListaTests
    Inherits BazaTest

    Private ReadOnly kl As New clsKursnaListaData

    Public Sub New(ByVal baza As StandIn)
        MyBase.New(baza)
    End Sub

    Private Sub Snimi(verzija As Integer, kursEUR As Decimal)
        Dim t As New DataTable
        ' VaziZa is the number of units a rate applies to. HUF at 29.5 for 100 units comes back
        ' from UcitajKursZaValutu as 0.295 per unit.
        t.Columns.Add("Valuta") : t.Columns.Add("Kurs", GetType(Decimal)) : t.Columns.Add("RB", GetType(Decimal)) : t.Columns.Add("VaziZa", GetType(Decimal))
        t.Rows.Add("EUR", kursEUR, 1D, 1D)
        t.Rows.Add("HUF", 29.5D, 2D, 100D)
        ' The version number is saved with the list, and DajMaxVerzijuKursnaLista later returns
        ' the highest one.
        kl.SnimiKursnuListu(t, verzija)
    End Sub

    <Fact>
    Public Sub SnimiKursnuListu_TekucaListaIKursevi()
        ' Both tables are emptied, KursnaListaOdnos first, so the maximum version and date come
        ' only from the list this test saves.
        Sql("DELETE FROM KursnaListaOdnos")
        Sql("DELETE FROM KursnaLista")
        Snimi(7, 117.2D)
        Assert.Equal(7, kl.DajMaxVerzijuKursnaLista())
        Assert.Equal(Date.Today, kl.DajMaxDatumKursnaLista())
        Assert.Equal({"EUR", "HUF"}, kl.UcitajKursnuListu(Date.Today).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Valuta"))))
        Assert.Equal(117.2D, kl.UcitajKursZaValutu("EUR"))
        ' 29.5 / 100 gives 0.295. An unknown currency gives 0 instead of throwing.
        Assert.Equal(0.295D, kl.UcitajKursZaValutu("HUF"))
        Assert.Equal(0D, kl.UcitajKursZaValutu("XYZ"))
    End Sub

    ''' <summary>
    ''' Nova lista zatvara prethodnu danom snimanja: kurs na dan unutar perioda stare liste je njen,
    ''' pre svih lista nema kursa, od dana snimanja vazi nova, a na dan pocetka liste vazi ta lista.
    ''' </summary>
    <Fact>
    Public Sub KursNaDan_UnutarIVanPeriodaListe()
        Sql("DELETE FROM KursnaListaOdnos")
        Sql("DELETE FROM KursnaLista")
        Snimi(1, 117D)
        ' Moving the first list's start date back opens a past period in which on-day lookups must
        ' find version 1.
        Sql("UPDATE KursnaLista SET DatumOD = '2024-01-01'")
        Snimi(2, 118D)
        ' Saving version 2 closes version 1 by setting its DatumDO to today.
        Assert.Equal(Date.Today, CDate(Sql("SELECT DatumDO FROM KursnaLista WHERE Verzija = 1")))

        ' A day inside the old period gives the old rate of 117, and a day before every list gives
        ' 0.
        Assert.Equal(117D, kl.UcitajKursZaValutuNaDan("EUR", #6/1/2024#))
        Assert.Equal(0D, kl.UcitajKursZaValutuNaDan("EUR", #12/1/2023#))
        Assert.Equal(118D, kl.UcitajKursZaValutuNaDan("EUR", Date.Today.AddDays(1)))
        ' The start day of the old list belongs to that list, while today, the closing day,
        ' already belongs to the new list (118).
        Assert.Equal(117D, kl.UcitajKursZaValutuNaDan("EUR", #1/1/2024#))
        Assert.Equal(118D, kl.UcitajKursZaValutuNaDan("EUR", Date.Today))
        Assert.Equal(118D, kl.UcitajKursZaValutu("EUR"))
        ' UcitajKursnuListu by date picks the list valid on that day. A date a year ahead gets the
        ' newest list, and a date before every list gets an empty table.
        Assert.Equal(117D, CDec(kl.UcitajKursnuListu(#6/1/2024#).Rows(0)("Kurs")))
        Assert.Equal(118D, CDec(kl.UcitajKursnuListu(Date.Today.AddYears(1)).Rows(0)("Kurs")))
        Assert.Equal(0, kl.UcitajKursnuListu(#12/1/2023#).Rows.Count)
        Assert.Equal(2, kl.DajMaxVerzijuKursnaLista())
    End Sub
End Class

<Collection("Baza")>
Public Class GarancijeTests
    Inherits BazaTest

    Private ReadOnly gar As New clsGarancijeData

    Public Sub New(ByVal baza As StandIn)
        MyBase.New(baza)
    End Sub

    <Fact>
    Public Sub SnimiGaranciju_NoviDobijajuKljucIzmenjeniSeMenjaju_Obrisi()
        Dim ds As New DSGarancije
        ' GarancijaID 0 is only a placeholder. Saving writes distinct positive keys back into both
        ' rows.
        Dim a = ds.Garancija.AddGarancijaRow(0, 1, "300", "CO1", "G-1", "2024", "Opsta", "Tranzit")
        Dim b = ds.Garancija.AddGarancijaRow(0, 2, "300", "CO1", "G-2", "2024", "Pojedinacna", "Uvoz")
        gar.SnimiGaranciju(ds)
        Assert.True(a.GarancijaID > 0)
        Assert.NotEqual(a.GarancijaID, b.GarancijaID)

        ' Redovi ostaju Added, pa se posle AcceptChanges salje samo izmenjeni.
        ds.AcceptChanges()
        b.Opis = "Izmenjena"
        ' Svrha is changed directly in the database for row a. The change survives the next save
        ' because a is unchanged after AcceptChanges, so only b is written.
        Sql("UPDATE Garancija SET Svrha = N'Rucno' WHERE GarancijaID = " & a.GarancijaID)
        gar.SnimiGaranciju(ds)
        Dim ucitane = gar.UcitajGarancije().Garancija.Cast(Of DSGarancije.GarancijaRow)
        Assert.Equal("Izmenjena", ucitane.Single(Function(r) r.GarancijaID = b.GarancijaID).Opis)
        Assert.Equal("Rucno", ucitane.Single(Function(r) r.GarancijaID = a.GarancijaID).Svrha)

        gar.ObrisiGaranciju(a.GarancijaID)
        Assert.DoesNotContain(gar.UcitajGarancije().Garancija.Cast(Of DSGarancije.GarancijaRow), Function(r) r.GarancijaID = a.GarancijaID)
    End Sub

    ' Kad kasniji red ne prodje, raniji novi red ostaje bez kljuca, pa ga ponovljeno snimanje upisuje.
    <Fact>
    Public Sub SnimiGaranciju_NeuspelaSerijaNeDajeKljuceve()
        Dim ds As New DSGarancije
        ' Relaxing AllowDBNull lets b carry a null Svrha into the save, where the database rejects
        ' it.
        ds.Garancija.Columns("Svrha").AllowDBNull = True
        Dim a = ds.Garancija.AddGarancijaRow(0, 1, "301", "CO1", "G-3", "2024", "Opsta", "Tranzit")
        Dim b = ds.Garancija.AddGarancijaRow(0, 1, "301", "CO1", "G-4", "2024", "Opsta", Nothing)
        Assert.ThrowsAny(Of Exception)(Sub() gar.SnimiGaranciju(ds))
        ' The failure leaves a without a key, so fixing b and saving again writes both G-3 and
        ' G-4.
        Assert.Equal(0, a.GarancijaID)
        b.Svrha = "Uvoz"
        gar.SnimiGaranciju(ds)
        ' Filtering on PIB "301" and sorting by number limits the assert to this test's two rows,
        ' each found exactly once.
        Assert.Equal({"G-3", "G-4"}, gar.UcitajGarancije().Garancija.Cast(Of DSGarancije.GarancijaRow).Where(Function(r) r.PIB = "301").Select(Function(r) r.BrojGarancije).OrderBy(Function(x) x))
    End Sub
End Class

<Collection("Baza")>
Public Class UgovoriTests
    Inherits BazaTest

    Private ReadOnly ugovori As New clsUgovoriData

    Public Sub New(ByVal baza As StandIn)
        MyBase.New(baza)
    End Sub

    <Fact>
    Public Sub UcitajUgovore_DajUgovorSaStavkama()
        ' Contract 11 is inserted before 10, so the list order of U-2024-1 before U-2024-2 does
        ' not come from insert order.
        Sql("INSERT INTO Ugovor VALUES (11, 'U-2024-2')")
        Sql("INSERT INTO Ugovor VALUES (10, 'U-2024-1')")
        Sql("INSERT INTO UgovorCene VALUES (10, 'S1', N'Carinjenje', 50)")
        Sql("INSERT INTO UgovorCene VALUES (11, 'S1', N'Carinjenje', 60)")
        Sql("INSERT INTO Ugovor_VrstaUsluge VALUES (10, 'V1', N'Zastupanje')")
        Sql("INSERT INTO Ugovor_OrgJed VALUES (10, 'OJ1', N'Centrala', N'', 1)")
        Sql("INSERT INTO UgovorenaKamata VALUES (10, 1, 0, 30, 5)")

        Dim lista = ugovori.UcitajUgovore()
        Assert.Equal("Ugovor", lista.TableName)
        Assert.Equal({"U-2024-1", "U-2024-2"}, lista.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("BrojUgovora"))))

        ' DajUgovor(10) returns contract 10 with its price of 50, not contract 11's price of 60,
        ' plus one row from each of the three other related tables.
        Dim ds = ugovori.DajUgovor(10)
        Assert.Equal("U-2024-1", ds.Ugovor(0).BrojUgovora)
        Assert.Equal(50D, ds.UgovorCene(0).Iznos)
        Assert.Single(ds.Ugovor_VrstaUsluge)
        Assert.Single(ds.Ugovor_OrgJed)
        Assert.Single(ds.UgovorenaKamata)
        ' An unknown contract ID gives an empty Ugovor table rather than Nothing.
        Assert.Empty(ugovori.DajUgovor(99).Ugovor)
    End Sub
End Class

<Collection("Baza")>
Public Class KomintentTests
    Inherits BazaTest

    Private ReadOnly kom As New clsKomintentData

    Public Sub New(ByVal baza As StandIn)
        MyBase.New(baza)
    End Sub

    Private Shared Function Komintent(naziv As String) As clsKomintent
        ' Every text field is set, with empty strings where a value is not needed. The shared PIB
        ' "400" lets the test pick its own rows out of the full list.
        Return New clsKomintent With {.Naziv = naziv, .Adresa = "Ulica 1", .PostBroj = "11000", .Mesto = "Beograd",
            .Email = "", .Telefon = "", .Kontakt = "", .PIB = "400", .ZiroRacun = "", .MaticniBroj = "", .Zemlja = "RS"}
    End Function

    <Fact>
    Public Sub SnimiKomintenta_NovDobijaKljucPaSeMenja_UcitajIObrisi()
        Dim z = Komintent("Zeta d.o.o.")
        Dim a = Komintent("Alfa d.o.o.")
        kom.SnimiKomintenta(z)
        kom.SnimiKomintenta(a)
        ' SnimiKomintenta writes the new KomintentID back into the object it was given.
        Assert.True(z.KomintentID > 0)
        Assert.NotEqual(z.KomintentID, a.KomintentID)

        a.Mesto = "Novi Sad"
        kom.SnimiKomintenta(a)
        Dim lista = kom.UcitajKomintente().Rows.Cast(Of DataRow).Where(Function(r) CStr(r("PIB")) = "400").ToList()
        ' The list is sorted by Naziv, so Alfa comes before Zeta even though Zeta was saved first.
        Assert.Equal({"Alfa d.o.o.", "Zeta d.o.o."}, lista.Select(Function(r) CStr(r("Naziv"))))
        Assert.Equal("Novi Sad", CStr(lista(0)("Mesto")))
        ' The country saved as Zemlja appears in the list under the column ZP.
        Assert.Equal("RS", CStr(lista(0)("ZP")))
        ' The changed town also shows up in the address book that PopuniAdresar fills.
        Assert.Equal("Novi Sad", New clsSifranikData().PopuniAdresar().Komintent.FindByKomintentID(a.KomintentID).Mesto)

        ' ObrisiKomintenta takes an Integer, so the ID is converted with CInt.
        kom.ObrisiKomintenta(CInt(z.KomintentID))
        Assert.Null(New clsSifranikData().PopuniAdresar().Komintent.FindByKomintentID(z.KomintentID))
        Assert.Null(kom.UcitajKomintenta())
    End Sub

    ''' <summary>Status se cita po PIB-u; ponovno snimanje menja isti red, a nepoznat ili obrisan PIB i status NULL daju 0.</summary>
    <Fact>
    Public Sub CrnaLista_StatusSnimanjeBrisanje()
        ' Entries are keyed by PIB, so the second call for "500" below updates the same entry's
        ' status and note instead of adding a row.
        kom.SnimiKomintentaCrnaLista("500", "Beta", "Dug", 2)
        kom.SnimiKomintentaCrnaLista("501", "Alfa", "", 1)
        ' This row is inserted without a status, to check that a NULL status reads as 0.
        Sql("INSERT INTO CrnaLista (PIB, Naziv) VALUES ('502', N'Gama')")
        Assert.Equal(2, kom.VratiStatusKomintentCrnaLista("500"))
        kom.SnimiKomintentaCrnaLista("500", "Beta", "Dug placen", 3)
        Assert.Equal(3, kom.VratiStatusKomintentCrnaLista("500"))
        Dim lista = kom.UcitajCrnuListu().CrnaLista
        ' The list comes back sorted by Naziv: Alfa, Beta, Gama.
        Assert.Equal({"Alfa", "Beta", "Gama"}, lista.Cast(Of DSCrnaLista.CrnaListaRow).Where(Function(r) r.PIB.StartsWith("50")).Select(Function(r) r.Naziv))
        Assert.Equal("Dug placen", lista.FindByPIB("500").Napomena)

        kom.ObrisiKomintentaCrnaLista("500")
        ' A deleted PIB, an unknown PIB and a NULL status all return 0.
        Assert.Equal(0, kom.VratiStatusKomintentCrnaLista("500"))
        Assert.Equal(0, kom.VratiStatusKomintentCrnaLista("nema"))
        Assert.Equal(0, kom.VratiStatusKomintentCrnaLista("502"))
    End Sub
End Class
