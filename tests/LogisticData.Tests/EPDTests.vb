''' <summary>
''' Elektronsko podnosenje (clsEPDData, clsEPDNAPData): obelezavanje, liste, ucitavanje, statusi i poruke.
''' </summary>
<Collection("Baza")>
Public Class EPDTests
    Inherits BazaTest

    Private ReadOnly epd As New clsEPDData
    Private ReadOnly nap As New clsEPDNAPData

    Public Sub New(ByVal baza As StandIn)
        MyBase.New(baza)
    End Sub

    ''' <summary>
    ''' ostalo has the form "columns=values" and is split at '='. "EPDStatus, NAPStatus=11, 'KONT'"
    ''' adds ", EPDStatus, NAPStatus" to the columns and ", 11, 'KONT'" to the values; a second '='
    ''' would cut the values short.
    ''' </summary>
    Private Sub NovaDeklaracija(ByVal broj As String, Optional ByVal korisnik As String = "epd", Optional ByVal ostalo As String = "")
        Sql("INSERT INTO Deklaracija (BrojDokumenta, KorisnikID, TipDokumenta" & If(ostalo = "", "", ", " & ostalo.Split("="c)(0)) &
            ") VALUES ('" & broj & "', '" & korisnik & "', 1" & If(ostalo = "", "", ", " & ostalo.Split("="c)(1)) & ")")
    End Sub

    ''' <summary>
    ''' izraz can be any SQL expression, such as ISNULL(EPDVerzija, 0).
    ''' </summary>
    Private Function Kolona(ByVal broj As String, ByVal izraz As String) As Object
        Return Sql("SELECT " & izraz & " FROM Deklaracija WHERE BrojDokumenta = '" & broj & "'")
    End Function

    ''' <summary>
    ''' Sorted, unlike the helper of the same name in EPDPregledTests, so these checks ignore row
    ''' order.
    ''' </summary>
    Private Shared Function Brojevi(ByVal tabela As DataTable) As String
        Return String.Join(",", tabela.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("BrojDokumenta"))).OrderBy(Function(b) b))
    End Function

    ''' <summary>
    ''' Keeps row order for the checks that depend on it.
    ''' </summary>
    Private Shared Function Poruke(ByVal tabela As DataTable) As String()
        Return tabela.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("MessageID"))).ToArray()
    End Function

    Private Sub Poruka(ByVal broj As String, ByVal id As String, ByVal rezultat As String, Optional ByVal operacija As String = "SEND",
                            Optional ByVal sifra As String = "", Optional ByVal prilog As String = Nothing)
        ' Every message gets type STATUS, scenario "SC-" & broj and date 1 May 2026. Later checks
        ' rely on the scenario and the date.
        Dim p As New EPDStatusnaPoruka With {.BrojDokumenta = broj, .IDPoruke = id, .Rezultat = rezultat, .Operacija = operacija,
            .TipPoruke = "STATUS", .SifraPoruke = sifra, .Prilog = prilog, .ScenarioID = "SC-" & broj, .DatumPoruke = New Date(2026, 5, 1),
            .SifraGreske = "", .KorisnikID = "epd"}
        nap.SnimiStatusnuPoruku(p)
    End Sub

    <Fact>
    Public Sub ObeleziZaEPD_ListeStandardICert_ObeleziEPDPoslat()
        NovaDeklaracija("E-1", "epd1")
        NovaDeklaracija("E-2", "epd1")
        Sql("INSERT INTO SazetaDeklaracija (BrojDokumenta, KorisnikID, TipDokumenta) VALUES ('ES-1', 'epd1', 1)")
        ' The arguments are number, document kind, status and agent. E-1 gets status 2, while E-2
        ' and the summary ES-1 (kind 2) get 11 and 12.
        epd.ObeleziZaEPD("E-1", 1, 2, "AG7")
        epd.ObeleziZaEPD("E-2", 1, 11, "AG7")
        epd.ObeleziZaEPD("ES-1", 2, 12, "AG8")
        ' Status 2 puts E-1 in the standard list; statuses 11 and 12 put E-2 and ES-1 in the
        ' certificate list.
        Assert.Equal("E-1", Brojevi(epd.UcitajDeklaracijeZaEPDStandard("epd1")))
        Assert.Equal("E-2,ES-1", Brojevi(epd.UcitajDeklaracijeZaEPDCert("epd1")))
        ' With a blank user the list still holds epd1's rows, so the one row is picked out by user
        ' and kind.
        Assert.Equal("E-2", Assert.Single(epd.UcitajDeklaracijeZaEPDCert(" ").Select("KorisnikID = 'epd1' AND VrstaDokumentaID = 1"))("BrojDokumenta"))
        Assert.Equal("AG7", Kolona("E-1", "BrojAgenta"))
        ' Marking as sent gives the declaration EPDStatus 3 and EPDUpdate 1, and gives the summary
        ' EPDStatus 13.
        epd.ObeleziEPDPoslat("E-1", 1, 1)
        epd.ObeleziEPDPoslat("ES-1", 2, 0)
        Assert.Equal(3, CInt(Kolona("E-1", "EPDStatus")))
        Assert.Equal(1, CInt(Kolona("E-1", "EPDUpdate")))
        Assert.Equal(13, CInt(Sql("SELECT EPDStatus FROM SazetaDeklaracija WHERE BrojDokumenta = 'ES-1'")))
    End Sub

    <Fact>
    Public Sub UcitajDeklaracijuISazetuZaEPD_ObeleziJCIAutorizovan()
        NovaDeklaracija("E-3")
        Sql("INSERT INTO DeklaracijaNaimenovanje (BrojDeklaracije, RedniBroj) VALUES ('E-3', 1)")
        Sql("INSERT INTO DeklaracijaNaimenovanje (BrojDeklaracije, RedniBroj) VALUES ('E-3', 2)")
        Sql("INSERT INTO SpecifikacijaVozila (BrojDeklaracije, RedniBroj, RegBroj) VALUES ('E-3', 1, 'BG-1')")
        Sql("INSERT INTO SpecifikacijaIsprava (BrojDeklaracije, RBNaimenovanje, RedniBroj) VALUES ('E-3', 1, 1)")
        ' The EPD and NAP loaders must return the same content.
        For Each ds In {epd.UcitajDeklaracijuZaEPD("E-3"), nap.UcitajDeklaracijuZaEPD("E-3")}
            Assert.Equal("epd", ds.Deklaracija(0).KorisnikID)
            Assert.Equal(2, ds.DeklaracijaNaimenovanje.Count)
            Assert.Equal("BG-1", ds.SpecifikacijaVozila(0).RegBroj)
            Assert.Equal(1, ds.SpecifikacijaIsprava.Count)
        Next
        Sql("INSERT INTO SazetaDeklaracija (BrojDokumenta, Opis) VALUES ('ES-3', N'Sazeta')")
        Sql("INSERT INTO SazetaDeklaracijaNaimenovanje (BrojDeklaracije, RedniBroj) VALUES ('ES-3', 1)")
        Sql("INSERT INTO SpecifikacijaVozilaSD (BrojDeklaracije, RedniBroj) VALUES ('ES-3', 1)")
        Dim sazeta = epd.UcitajSazetuZaEPD("ES-3")
        Assert.Equal("Sazeta", sazeta.SazetaDeklaracija(0).Opis)
        Assert.Equal(1, sazeta.SazetaDeklaracijaNaimenovanje.Count)
        Assert.Equal(1, sazeta.SpecifikacijaVozilaSD.Count)
        ' Both classes set Autorizovan to 1.
        epd.ObeleziJCIAutorizovan("E-3")
        Assert.Equal(1, CInt(Kolona("E-3", "Autorizovan")))
        NovaDeklaracija("E-4")
        nap.ObeleziJCIAutorizovan("E-4")
        Assert.Equal(1, CInt(Kolona("E-4", "Autorizovan")))
    End Sub

    <Fact>
    Public Sub ObeleziZaEPDNAP_ScenarioPaketStatusi_ResetujStatusNAP()
        NovaDeklaracija("N-1")
        ' The NAP variant also takes a scenario, a package and a NAP status.
        nap.ObeleziZaEPD("N-1", 1, 11, "AG7", "SC-77", "PK-77", "KONT")
        Assert.Equal("SC-77", nap.UcitajScenarioZaDeklaraciju("N-1"))
        Assert.Equal("PK-77", nap.UcitajPackageIDZaDeklaraciju("N-1"))
        Assert.Equal("KONT", nap.DajTrenutniNAPEPDStatus("N-1"))
        Assert.Equal(11, nap.DajTrenutniEPDStariStatus("N-1"))
        Assert.Equal("N-1", nap.DajBrojDeklaracijeZaScenarioID("SC-77"))
        ' Resetting clears the scenario, package and NAP status to empty and sets the old status
        ' and NAP to 0; the scenario no longer leads back to N-1.
        nap.ResetujStatusNAP("N-1", 1)
        Assert.Equal("", nap.UcitajScenarioZaDeklaraciju("N-1"))
        Assert.Equal("", nap.UcitajPackageIDZaDeklaraciju("N-1"))
        Assert.Equal("", nap.DajTrenutniNAPEPDStatus("N-1"))
        Assert.Equal(0, nap.DajTrenutniEPDStariStatus("N-1"))
        Assert.Equal(0, CInt(Kolona("N-1", "NAP")))
        Assert.Null(nap.DajBrojDeklaracijeZaScenarioID("SC-77"))
        ' An unknown number gives Nothing for the scenario but 0 for the old status.
        Assert.Null(nap.UcitajScenarioZaDeklaraciju("nema"))
        Assert.Equal(0, nap.DajTrenutniEPDStariStatus("nema"))
    End Sub

    <Fact>
    Public Sub NAPListe_ZaSlanjeIZaProveruStatusa()
        ' Each string is "number,status", and every row gets EPDStatus 12 through
        ' nap.ObeleziZaEPD.
        For Each d In {"N-2,KONT", "N-3,PROS", "N-4,KONT-POSLAT", "N-5,PROS-POSLAT", "N-6,PROS-OK"}
            NovaDeklaracija(d.Split(","c)(0), "epd2")
            nap.ObeleziZaEPD(d.Split(","c)(0), 1, 12, "AG7", "S", "P", d.Split(","c)(1))
        Next
        ' N-7 also has KONT, but it is inserted directly with EPDStatus 11.
        NovaDeklaracija("N-7", "epd2", "EPDStatus, NAPStatus=11, 'KONT'")
        ' Only N-2 and N-3 are waiting to be sent; N-7 is absent even though its status is KONT.
        Assert.Equal("N-2,N-3", Brojevi(nap.UcitajDeklaracijeZaEPDCert("epd2")))
        ' Only the -POSLAT rows wait for a status check. PROS-OK (N-6) appears in neither list.
        Assert.Equal("N-4,N-5", Brojevi(nap.UcitajDeklaracijeZaProveruStatusa("epd2")))
        ' The older class lists N-7 but none of the rows marked through nap.
        Assert.Equal("N-7", Brojevi(epd.UcitajDeklaracijeZaEPDCert("epd2")))
    End Sub

    <Fact>
    Public Sub StatusnePoruke_SnimiUcitajACKProveriRacunJCI()
        NovaDeklaracija("N-8")
        Poruka("N-8", "M-1", "ACK")
        Poruka("N-8", "M-2", "CusResMessage", sifra:="420", prilog:="<racun/>")
        Poruka("N-8", "M-3", "", sifra:="429", prilog:="<jci1/>")
        Poruka("N-8", "M-4", "", sifra:="599", prilog:="<jci2/>")
        ' Moving M-1's Datum into 2030 makes it the newest ACK, even though M-5 is saved later.
        Sql("UPDATE NAPPoruka SET Datum = '2030-01-01' WHERE MessageID = 'M-1'")
        Poruka("N-8", "M-5", "ACK")
        ' The latest ACK is chosen by Datum, not by insert order.
        Assert.Equal("M-1", nap.DajPoslednjuACKPorukuZaDeklaraciju("N-8"))
        Assert.Null(nap.DajPoslednjuACKPorukuZaDeklaraciju("nema"))
        ' Matches only when the scenario is SC-N-8, the one Poruka gave to M-2.
        Assert.True(nap.ProeriPorukuZaID("M-2", "SC-N-8"))
        Assert.False(nap.ProeriPorukuZaID("M-2", "SC-drugi"))
        ' The customs invoice comes from M-2's attachment.
        Assert.Equal("<racun/>", nap.UcitajCarinskiRacun("N-8"))
        ' M-3 (429) and M-4 (599) both have attachments, and M-4's is the one returned.
        Assert.Equal("<jci2/>", nap.UcitajJCI("N-8"))
        Assert.Null(nap.UcitajJCI("nema"))
        ' PorukaID is the key that UcitajNAPPoruku reads by.
        Dim id = CInt(Sql("SELECT PorukaID FROM NAPPoruka WHERE MessageID = 'M-2'"))
        Dim procitana = nap.UcitajNAPPoruku(id)(0)
        Assert.Equal("SC-N-8", procitana.ScenarioID)
        ' DatumPoruke comes back as DatumNAP.
        Assert.Equal(New Date(2026, 5, 1), procitana.DatumNAP)
        Assert.Equal("420", procitana.SifraPoruke)
    End Sub

    <Fact>
    Public Sub UcitajPorukeZaDeklaraciju_OdgovorGreskaIliPolling()
        NovaDeklaracija("N-9")
        Poruka("N-9", "P-1", "ACK")
        Poruka("N-9", "P-2", "CusResMessage")
        Poruka("N-9", "P-3", "ACK", "POLLING")
        Poruka("N-9", "P-4", "NACK")
        ' P-4 gets an error code and the latest Datum.
        Sql("UPDATE NAPPoruka SET ErrCode = N'E12', Datum = '2030-01-01' WHERE MessageID = 'P-4'")
        ' P-3 is changed into a GETMESSAGE message.
        Sql("UPDATE NAPPoruka SET TipPoruke = 'GETMESSAGE' WHERE MessageID = 'P-3'")
        Poruka("N-9", "P-5", "ACK", "POLLING")
        ' The list holds P-2, P-4 and P-5, with P-4 first because of its Datum. P-1 (an ACK on
        ' SEND) and P-3 are left out.
        Dim lista = nap.UcitajPorukeZaDeklaraciju("N-9")
        Assert.Equal("P-4", lista(0).MessageID)
        Assert.Equal({"P-2", "P-4", "P-5"}, Poruke(lista).OrderBy(Function(x) x))
    End Sub

    <Fact>
    Public Sub PollingPoruke_PotvrdiIOznaciNepotvrdjenu()
        NovaDeklaracija("N-10")
        Poruka("N-10", "Q-1", "ACK", "POLLING")
        ' Q-2 is a SEND message and never appears in the list.
        Poruka("N-10", "Q-2", "ACK", "SEND")
        Assert.Contains("Q-1", Poruke(nap.UcitajNepotvrdjenePollingPoruke()))
        Assert.DoesNotContain("Q-2", Poruke(nap.UcitajNepotvrdjenePollingPoruke()))
        ' Confirming drops Q-1; marking it unconfirmed brings it back.
        nap.PotvridStatusPoruke("Q-1")
        Assert.DoesNotContain("Q-1", Poruke(nap.UcitajNepotvrdjenePollingPoruke()))
        nap.OznaciPorukuNepotvrdjena("Q-1")
        Assert.Contains("Q-1", Poruke(nap.UcitajNepotvrdjenePollingPoruke()))
    End Sub

    <Fact>
    Public Sub ObeleziUspesnoINijePoslat_SnimiNAPPorukuZaDeklaraciju()
        NovaDeklaracija("N-11")
        nap.ObeleziUspesnoPoslat("N-11", "KONT-POSLAT")
        ' Two successful sends raise EPDVerzija to 2.
        nap.ObeleziUspesnoPoslat("N-11", "KONT-POSLAT")
        Assert.Equal(2, CInt(Kolona("N-11", "EPDVerzija")))
        Assert.Equal(1, CInt(Kolona("N-11", "EPDUpdate")))
        ' A failure sets NAPStatus but leaves the version at 2.
        nap.ObeleziNijePoslat("N-11", "KONT-GRESKA")
        Assert.Equal("KONT-GRESKA", Kolona("N-11", "NAPStatus"))
        Assert.Equal(2, CInt(Kolona("N-11", "EPDVerzija")))
        nap.SnimiNAPPorukuZaDeklaraciju("N-11", "Odbijeno")
        Assert.Equal("Odbijeno", Kolona("N-11", "NAPPoruka"))
    End Sub

    ' Prelazi statusa: KONT* (osim KONT i KONT-GRESKA) povecava verziju; PROS-LG/PROS-OK daju EPDStatus 13, a sa
    ' kontrolnim brojem i ERPStatus 1; poruka se upisuje samo kad nije prazna.
    <Theory>
    <InlineData("KONT-POSLAT", "", "Poslato", 11, 0, 1, "", "Poslato")>
    <InlineData("KONT", "K-1", "Primljeno", 11, 0, 0, "", "Primljeno")>
    <InlineData("KONT-GRESKA", "", "", 11, 0, 0, "", "stara")>
    <InlineData("PROS-LG", "K-2", "Pusteno", 13, 1, 0, "K-2", "Pusteno")>
    <InlineData("PROS-OK", "K-3", "", 13, 1, 0, "K-3", "stara")>
    <InlineData("PROS-OK", "", "Ok", 13, 0, 0, "", "Ok")>
    <InlineData("PROS-POSLAT", "K-4", "", 11, 0, 0, "", "stara")>
    <InlineData("PROS-OK", "K-5", Nothing, 13, 1, 0, "K-5", "stara")>
    Public Sub SnimiStatusDeklaracije_Prelazi(ByVal status As String, ByVal kontrolnik As String, ByVal poruka As String, ByVal epdStatus As Integer,
                                              ByVal erpStatus As Integer, ByVal verzija As Integer, ByVal upisaniKontrolnik As String, ByVal napPoruka As String)
        ' The first four status letters, the kontrolnik and the message length give each row its
        ' own number, for example "T-PROSK-27" for PROS-LG, K-2, "Pusteno". Len(Nothing) is 0, the
        ' same as Len("").
        Dim broj = "T-" & status.Substring(0, 4) & kontrolnik & Len(poruka)
        ' Every row starts from EPDStatus 11, ERPStatus 0, NAPPoruka 'stara' and an empty
        ' NAPBrojKontrolnik.
        NovaDeklaracija(broj, "epd", "EPDStatus, ERPStatus, NAPPoruka, NAPBrojKontrolnik=11, 0, 'stara', ''")
        nap.SnimiStatusDeklaracije(broj, status, kontrolnik, poruka)
        Assert.Equal(status, Kolona(broj, "NAPStatus"))
        Assert.Equal(epdStatus, CInt(Kolona(broj, "EPDStatus")))
        Assert.Equal(erpStatus, CInt(Kolona(broj, "ERPStatus")))
        ' ISNULL is used because the version stays NULL when a transition does not raise it.
        Assert.Equal(verzija, CInt(Kolona(broj, "ISNULL(EPDVerzija, 0)")))
        ' The control number is stored only with PROS-LG or PROS-OK; PROS-POSLAT with K-4 leaves
        ' it empty.
        Assert.Equal(upisaniKontrolnik, Kolona(broj, "NAPBrojKontrolnik"))
        ' An empty or Nothing message keeps 'stara'.
        Assert.Equal(napPoruka, Kolona(broj, "NAPPoruka"))
    End Sub

    ' Baza nedostupna: greska veze stize do pozivaoca, ne NullReferenceException iz Rollback.
    <Fact>
    Public Sub BazaNedostupna_GreskaVezeStizeDoPozivaoca()
        ' As the comment above says, the connection error must reach the caller for each of these
        ' calls, not a NullReferenceException.
        NalogPrevozneIspraveTests.BezServera(Baza, Sub() nap.ObeleziJCIAutorizovan("X"), Sub() nap.PotvridStatusPoruke("X"), Sub() nap.ObeleziUspesnoPoslat("X", "S"),
                    Sub() nap.ObeleziNijePoslat("X", "S"), Sub() nap.SnimiStatusDeklaracije("X", "S", "", "P"),
                    Sub() nap.SnimiNAPPorukuZaDeklaraciju("X", "P"), Sub() nap.OznaciPorukuNepotvrdjena("X"))
    End Sub
End Class
