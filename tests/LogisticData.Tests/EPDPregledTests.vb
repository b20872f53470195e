''' <summary>
''' Pregled dokumenata (clsPregledDokumenataData): grupe i filteri, NAP pregled, izvestaji, napomene, brisanje.
''' </summary>
<Collection("Baza")>
Public Class EPDPregledTests
    Inherits BazaTest

    Private ReadOnly pregled As New clsPregledDokumenataData
    ''' <summary>
    ''' Od and Do span 1 to 10 March 2031. Rows dated on either end check that both bounds are
    ''' inclusive.
    ''' </summary>
    Private Shared ReadOnly Od As New Date(2031, 3, 1), [Do] As New Date(2031, 3, 10)

    Public Sub New(ByVal baza As StandIn)
        MyBase.New(baza)
    End Sub

    ''' <summary>
    ''' Wraps the document kinds into the ArrayList that UcitajDokumenta takes.
    ''' </summary>
    Private Shared Function Lista(ParamArray vrednosti() As Integer) As ArrayList
        Return New ArrayList(vrednosti)
    End Function

    ''' <summary>
    ''' Joins the "Broj" column in the order the rows come back, without sorting, so the expected
    ''' strings also check that order.
    ''' </summary>
    Private Shared Function Brojevi(ByVal tabela As DataTable) As String
        Return String.Join(",", tabela.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("Broj"))))
    End Function

    ''' <summary>
    ''' Inserts a declaration at midnight of datum. Without nap the row gets NAP 0 and NAPStatus
    ''' NULL; with it, NAP 1 and that status. The default KCDatum, 1 April, lies outside Od to Do.
    ''' </summary>
    Private Sub Deklaracija(ByVal broj As String, ByVal datum As String, ByVal epd As Integer, ByVal erp As Integer, ByVal kc As Integer,
                            Optional ByVal nap As String = Nothing, Optional ByVal kcDatum As String = "2031-04-01")
        Sql("INSERT INTO Deklaracija (BrojDokumenta, KorisnikID, TipDokumenta, Datum, KCDatum, EPDStatus, ERPStatus, KCStatus, NAP, NAPStatus) " &
            "VALUES ('" & broj & "', 'p', 1, '" & datum & " 00:00:00.000', '" & kcDatum & "', " & epd & ", " & erp & ", " & kc & ", " &
            If(nap Is Nothing, "0, NULL", "1, '" & nap & "'") & ")")
    End Sub

    <Fact>
    Public Sub UcitajDokumenta_PoGrupiStatusuDatumuIFilteru()
        ' D-2 is dated on Do and D-1 on Od. D-3 falls one day after Do, but its KCDatum of 5 March
        ' lies inside the range.
        Deklaracija("D-2", "2031-03-10", 1, 2, 3)
        Deklaracija("D-1", "2031-03-01", 3, 1, 4)
        Deklaracija("D-3", "2031-03-11", 1, 1, 3, kcDatum:="2031-03-05")
        Sql("INSERT INTO SazetaDeklaracija (BrojDokumenta, Datum, EPDStatus) VALUES ('S-1', '2031-03-02', 1)")
        Sql("INSERT INTO CMR (BrojDokumenta, Datum) VALUES ('C-1', '2031-03-03')")
        ' Both boundary rows are included, and D-3 is left out by its date.
        Assert.Equal("D-1,D-2,S-1", Brojevi(pregled.UcitajDokumenta(Lista(1, 2), 1, Od, [Do], 1, "")))
        ' A filter of a single space behaves like no filter.
        Assert.Equal("C-1", Brojevi(pregled.UcitajDokumenta(Lista(5, 6), 1, Od, [Do], 1, " ")))
        Assert.Equal("D-2,S-1", Brojevi(pregled.UcitajDokumenta(Lista(1), 2, Od, [Do], 1, "")))
        Assert.Equal("D-1", Brojevi(pregled.UcitajDokumenta(Lista(1), 3, Od, [Do], 1, "")))
        Assert.Equal("D-1", Brojevi(pregled.UcitajDokumenta(Lista(4), 4, Od, [Do], 1, "")))
        ' The last argument is added as a condition: of D-1, D-2 and S-1, only D-2 has ERPStatus
        ' 2.
        Assert.Equal("D-2", Brojevi(pregled.UcitajDokumenta(Lista(1, 2), 1, Od, [Do], 1, "ERPStatus = 2")))
        ' With the fifth argument set to 2 the range is applied to KCDatum. D-3 qualifies by 5
        ' March, while D-1 and D-2 carry 1 April.
        Assert.Equal("D-3", Brojevi(pregled.UcitajDokumenta(Lista(1), 1, Od, [Do], 2, "")))
    End Sub

    ' Grupe NAP pregleda: 1001 kontrola, 1002 pustanje (PROS statusi), 1003-1005 deklaracije sa POLLING porukama.
    <Fact>
    Public Sub UcitajDeklaracijeNAP_PoGrupama()
        Deklaracija("NP-1", "2031-03-02", 11, 0, 0, "KONT-OK")
        Deklaracija("NP-2", "2031-03-03", 11, 0, 0, "PROS")
        Deklaracija("NP-3", "2031-03-04", 13, 0, 0, "PROS-LG")
        Deklaracija("NP-4", "2031-03-05", 11, 0, 0, "KONT")
        Deklaracija("NP-5", "2031-03-06", 11, 0, 0)
        ' An unconfirmed POLLING message, with StatusPoruke 0, exists for NP-4 only.
        Sql("INSERT INTO NAPPoruka (BrojDokumenta, Operacija, StatusPoruke) VALUES ('NP-4', 'POLLING', 0)")
        ' Group 1000 returns the KONT-OK and PROS rows, but not NP-4 with plain KONT or NP-5 with
        ' no status.
        Assert.Equal("NP-1,NP-2,NP-3", Brojevi(pregled.UcitajDeklaracijeNAP(1000, Od, [Do], 1, "")))
        Assert.Equal("NP-1", Brojevi(pregled.UcitajDeklaracijeNAP(1001, Od, [Do], 1, "")))
        Assert.Equal("NP-2,NP-3", Brojevi(pregled.UcitajDeklaracijeNAP(1002, Od, [Do], 1, "")))
        ' The filter narrows group 1002 to NP-3, the only row with EPDStatus 13.
        Assert.Equal("NP-3", Brojevi(pregled.UcitajDeklaracijeNAP(1002, Od, [Do], 1, "EPDStatus = 13")))
        For Each grupa In {1003, 1004, 1005}
            Assert.Equal("NP-4", Brojevi(pregled.UcitajDeklaracijeNAP(grupa, Od, [Do], 1, "")))
        Next
        ' Setting the message status to 1 removes NP-4 from group 1003.
        Sql("UPDATE NAPPoruka SET StatusPoruke = 1 WHERE BrojDokumenta = 'NP-4'")
        Assert.Equal("", Brojevi(pregled.UcitajDeklaracijeNAP(1003, Od, [Do], 1, "")))
    End Sub

    <Fact>
    Public Sub Izvestaji_OsnovaBrojPrometSpecifikacija()
        Deklaracija("I-1", "2031-05-02", 3, 1, 1)
        Deklaracija("I-2", "2031-05-03", 3, 1, 1)
        Sql("UPDATE Deklaracija SET Postupak = '4000' WHERE BrojDokumenta IN ('I-1', 'I-2')")
        ' The upper bound is 10:00 on 3 May, so I-2 at midnight that day falls inside.
        Dim od As New Date(2031, 5, 1), [do] As New Date(2031, 5, 3, 10, 0, 0)
        Assert.Equal(2, pregled.UcitajIzvestajOsnova("SELECT BrojDokumenta FROM Deklaracija WHERE Datum BETWEEN @DatumOD AND @DatumDO", od, [do]).Rows.Count)
        ' The result is 2 only if "x" binds @KriterijumVrednost and "4000" binds @Postupak:
        ' KorisnikID is 'p', not "x", and both rows have Postupak 4000.
        Assert.Equal(2, pregled.UcitajIzvestaj("SELECT COUNT(*) FROM Deklaracija WHERE Postupak = @Postupak AND Datum BETWEEN @DatumOD AND @DatumDO AND KorisnikID <> @KriterijumVrednost", "x", "4000", od, [do]))
        ' Both rows have EPDStatus 3, so the last argument binds @Posao and the 1 binds @Top. TOP
        ' 1 with descending order leaves I-2 alone.
        Dim promet = pregled.UcitajPregledPrometa("SELECT TOP (@Top) BrojDokumenta FROM Deklaracija WHERE EPDStatus = @Posao AND Datum BETWEEN @DatumOD AND @DatumDO ORDER BY BrojDokumenta DESC", od, [do], 1, 3)
        Assert.Equal("I-2", promet.Rows(0)(0))
        Assert.Equal(1, promet.Rows.Count)
        ' The query runs exactly as given, with no parameters.
        Assert.Equal(2, pregled.UcitajSpecifikacijuIzvoz("SELECT * FROM Deklaracija WHERE BrojDokumenta LIKE 'I-%'").Rows.Count)
    End Sub

    <Fact>
    Public Sub DajVrsteIGrupeDokumenata()
        Sql("INSERT INTO VrstaDokumenta (VrstaDokumentaID, Naziv) VALUES (1, N'JCI')")
        Sql("INSERT INTO GrupeDokumenata (GrupaID, Naziv, NadGrupaID, Brisanje, VrstaDokumentaID, TipGrupe) VALUES (7, N'EPD', 0, 1, 11, 2)")
        Assert.Equal("JCI", pregled.DajVrsteDokumenata()(0)("Naziv"))
        Dim grupa = pregled.DajGrupeDokumenata().FindByGrupaID(7)
        ' The typed row exposes VrstaDokumentaID as VrstaID. Dodavanje reads 0 even though the
        ' insert set no value for it.
        Assert.Equal(11, grupa.VrstaID)
        Assert.Equal(0, grupa.Dodavanje)
        Assert.Equal(2, grupa.TipGrupe)
    End Sub

    <Fact>
    Public Sub NapomenaOpisKCDatumCarinskaOznakaIOpisNalogaSS()
        Deklaracija("O-1", "2031-06-01", 0, 0, 0)
        Sql("INSERT INTO AWB (BrojDokumenta) VALUES ('O-2')")
        Sql("INSERT INTO NalogSS (BrojNaloga) VALUES ('SS-O')")
        ' The second argument picks the document kind: 1 for the declaration O-1 and 8 for the AWB
        ' row O-2. Loading takes the kind as a string.
        pregled.SnimiNapomenuZaDokument("O-1", 1, "Hitno")
        pregled.SnimiNapomenuZaDokument("O-2", 8, "Avionom")
        Assert.Equal("Hitno", pregled.UcitajNapomenuZaDokument("O-1", "1"))
        Assert.Equal("Avionom", pregled.UcitajNapomenuZaDokument("O-2", "8"))
        ' Writes both Opis and Pozicija on the AWB row, which the check below finds by its new
        ' Opis.
        pregled.SnimiOpisZaDokument("O-2", 8, "Opis", "P1")
        Assert.Equal("P1", Sql("SELECT Pozicija FROM AWB WHERE Opis = N'Opis'"))
        pregled.SnimiDatumZaKC("O-1", New Date(2031, 6, 2))
        pregled.UpisiCarinskuOznaku("O-1", "1", "CO-5", New Date(2031, 6, 3))
        Assert.Equal("CO-5", Sql("SELECT CarinskaOznaka FROM Deklaracija WHERE BrojDokumenta = 'O-1'"))
        Assert.Equal(New Date(2031, 6, 2), CDate(Sql("SELECT KCDatum FROM Deklaracija WHERE BrojDokumenta = 'O-1'")))
        Assert.Equal(New Date(2031, 6, 3), CDate(Sql("SELECT DatumCarinskeOznake FROM Deklaracija WHERE BrojDokumenta = 'O-1'")))
        pregled.SnimiOpisZaNalogSS("SS-O", "Nalog", "P2")
        Assert.Equal("Nalog", Sql("SELECT Opis FROM NalogSS WHERE BrojNaloga = 'SS-O' AND Pozicija = N'P2'"))
    End Sub

    <Fact>
    Public Sub ObrisiSvakuVrstuDokumenta()
        ' Each document table gets a row with the same number, and each delete call below handles
        ' one kind.
        Dim tabele = {"Deklaracija", "SazetaDeklaracija", "CIM", "CMR", "EUR", "AWB", "FBL", "CT2"}
        For Each t In tabele
            Sql("INSERT INTO " & t & " (BrojDokumenta) VALUES ('X-1')")
        Next
        ' A CT2 child row, which ObrisiCT2 must remove along with its header.
        Sql("INSERT INTO CT2BIS (BrojDokumenta, RedniBroj) VALUES ('X-1', 1)")
        pregled.ObrisiDeklaraciju("X-1")
        pregled.ObrisiSazetuDeklaraciju("X-1")
        pregled.ObrisiCIM("X-1")
        pregled.ObrisiCMR("X-1")
        pregled.ObrisiEUR("X-1")
        pregled.ObrisiAWB("X-1")
        pregled.ObrisiFBL("X-1")
        pregled.ObrisiCT2("X-1")
        For Each t In tabele.Concat({"CT2BIS"})
            Assert.Equal(0, CInt(Sql("SELECT COUNT(*) FROM " & t & " WHERE BrojDokumenta = 'X-1'")))
        Next
    End Sub

End Class
