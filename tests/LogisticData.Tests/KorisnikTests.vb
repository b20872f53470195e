''' <summary>
''' Tests user and org-unit storage against the Baza database: saving and updating users, ordering
''' them by name, login lookup and the check before saving, then inserting and updating org units
''' and choosing the current one. Korisnik and OrgJed are Friend Shared, so other test classes can
''' build the same objects.
''' </summary>
<Collection("Baza")>
Public Class KorisnikTests
    Inherits BazaTest

    Private ReadOnly Podaci As New clsKorisnikData

    Public Sub New(ByVal baza As StandIn)
        MyBase.New(baza)
    End Sub

    ''' <summary>
    ''' The username is the ID in lower case, so the login lookup below uses "k-p" for ID "K-P".
    ''' </summary>
    Friend Shared Function Korisnik(ByVal id As String, ByVal ime As String, ByVal lozinka As String, Optional ByVal uloga As Integer = 1) As clsKorisnik
        Return New clsKorisnik With {.KorisnikID = id, .OrgJedID = "OJ1", .Ime = ime, .Prezime = "Test",
            .KorisnickoIme = id.ToLower(), .Lozinka = lozinka, .Uloga = uloga, .BrojAgenta = "A1",
            .PristupniKod = "", .SNSertifikat = ""}
    End Function

    <Fact>
    Public Sub UcitajKorisnike_RedjaPoImenuIPrezimenu()
        Podaci.SnimiKorisnika(Korisnik("K-Z", "Zoran", "z"))
        Podaci.SnimiKorisnika(Korisnik("K-A", "Ana", "a"))
        ' ImePrezime is read back as the first name, a space and the surname, for example "Ana
        ' Test". The order is checked only between these two users, since others may be present.
        Dim imena = Podaci.UcitajKorisnike().vKorisnik.Cast(Of DSKorisnik.vKorisnikRow)().Select(Function(r) r.ImePrezime).ToList()
        Assert.True(imena.IndexOf("Ana Test") < imena.IndexOf("Zoran Test"))
    End Sub

    <Fact>
    Public Sub SnimiKorisnika_DrugiPutMenjaIstogKorisnika()
        Podaci.SnimiKorisnika(Korisnik("K-M", "Marko", "m"))
        ' Saving again with the same ID changes the name and role of the existing user instead of
        ' adding a second one.
        Podaci.SnimiKorisnika(Korisnik("K-M", "Mirko", "m2", 3))
        Dim red = Podaci.UcitajKorisnike().vKorisnik.FindByKorisnikID("K-M")
        Assert.Equal("Mirko Test", red.ImePrezime)
        Assert.Equal(3, red.Uloga)
    End Sub

    <Fact>
    Public Sub UcitajKorisnickiNalog_NalaziPoImenuILozinci()
        Podaci.SnimiKorisnika(Korisnik("K-P", "Petar", "tajna"))
        Dim nalog = Podaci.UcitajKorisnickiNalog("k-p", "tajna").vKorisnik
        Assert.Single(nalog)
        Assert.Equal("K-P", nalog(0).KorisnikID)
        Assert.Equal("A1", nalog(0).BrojAgenta)
    End Sub

    <Fact>
    Public Sub UcitajKorisnickiNalog_PogresnaLozinkaNeNalaziNikoga()
        Podaci.SnimiKorisnika(Korisnik("K-L", "Luka", "tajna"))
        ' A wrong password, an empty password and an unknown username each return an empty table.
        Assert.Empty(Podaci.UcitajKorisnickiNalog("k-l", "tajna2").vKorisnik)
        Assert.Empty(Podaci.UcitajKorisnickiNalog("k-l", "").vKorisnik)
        Assert.Empty(Podaci.UcitajKorisnickiNalog("nepoznat", "tajna").vKorisnik)
    End Sub

    <Fact>
    Public Sub ProveriKorisnikaZaSnimanje_SamoPostojeciKojiNijeUloga2()
        Podaci.SnimiKorisnika(Korisnik("K-1", "Jovan", "j", 1))
        Podaci.SnimiKorisnika(Korisnik("K-2", "Ivan", "i", 2))
        ' A user with role 1 passes, while role 2 and an unknown ID both fail.
        Assert.True(Podaci.ProveriKorisnikaZaSnimanje("K-1"))
        Assert.False(Podaci.ProveriKorisnikaZaSnimanje("K-2"))
        Assert.False(Podaci.ProveriKorisnikaZaSnimanje("K-nema"))
    End Sub
End Class

<Collection("Baza")>
Public Class OrgJedTests
    Inherits BazaTest

    Private ReadOnly Podaci As New clsOrgJedData

    Public Sub New(ByVal baza As StandIn)
        MyBase.New(baza)
    End Sub

    Friend Shared Function OrgJed(ByVal id As String, ByVal mesto As String, Optional ByVal tekuca As Boolean = False) As clsOrgJed
        ' OJNAPID is "N" followed by the ID, so OJ-I gives NOJ-I.
        Return New clsOrgJed With {.OrgJedID = id, .Naziv = "Jedinica " & id, .Mesto = mesto, .OJNAPID = "N" & id, .IsCurrent = tekuca}
    End Function

    Private Function Jedinica(ByVal id As String) As DSOrgJed.OrgJedRow
        Return Podaci.UcitajOrgJedinice().OrgJed.FindByOrgJedID(id)
    End Function

    <Fact>
    Public Sub InsertOrgJed_UcitajOrgJedinice()
        Podaci.InsertOrgJed(OrgJed("OJ-I", "Beograd", True))
        Dim red = Jedinica("OJ-I")
        Assert.Equal("Beograd", red.Mesto)
        Assert.Equal("NOJ-I", red.OJNAPID)
        ' IsCurrent was passed as True, yet it reads back False, so InsertOrgJed does not set the
        ' current unit.
        Assert.False(red.IsCurrent)
    End Sub

    <Fact>
    Public Sub SnimiOrgJed_UpisujePaAzurirajOrgJedMenja()
        Podaci.SnimiOrgJed(OrgJed("OJ-S", "Novi Sad"))
        ' SnimiOrgJed inserts the unit and AzurirajOrgJed changes its Mesto in place.
        Podaci.AzurirajOrgJed(OrgJed("OJ-S", "Subotica"))
        Assert.Equal("Subotica", Jedinica("OJ-S").Mesto)
    End Sub

    <Fact>
    Public Sub SnimiDefaultOrgJed_TekucaJeSamoPoslednjaPostavljena()
        Podaci.SnimiOrgJed(OrgJed("OJ-A", "Nis"))
        Podaci.SnimiOrgJed(OrgJed("OJ-B", "Kraljevo"))
        Podaci.SnimiDefaultOrgJed(OrgJed("OJ-A", "Nis"))
        ' Single() throws unless exactly one row comes back, so each check proves that only the
        ' last unit chosen is current.
        Assert.Equal("OJ-A", Podaci.UcitajDefaultOrgJedinicu().OrgJed.Cast(Of DSOrgJed.OrgJedRow)().Single().OrgJedID)
        Podaci.SnimiDefaultOrgJed(OrgJed("OJ-B", "Kraljevo"))
        Assert.Equal("OJ-B", Podaci.UcitajDefaultOrgJedinicu().OrgJed.Cast(Of DSOrgJed.OrgJedRow)().Single().OrgJedID)
    End Sub
End Class
