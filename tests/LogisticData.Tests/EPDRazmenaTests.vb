''' <summary>
''' Razmena carinskih dokumenata (clsCDExchangeData): lista za razmenu, dokumenti i stanje u CGTDoc.
''' </summary>
<Collection("Baza")>
Public Class EPDRazmenaTests
    Inherits BazaTest

    Private ReadOnly razmena As New clsCDExchangeData

    Public Sub New(ByVal baza As StandIn)
        MyBase.New(baza)
    End Sub

    ''' <summary>
    ''' Returns a number's CGTDoc row as "DocStatus/TStatus", for example "5/2".
    ''' </summary>
    Private Function Stanje(ByVal broj As String) As String
        Return CStr(Sql("SELECT CAST(DocStatus AS varchar(5)) + '/' + CAST(TStatus AS varchar(5)) FROM CGTDoc WHERE DocNo = '" & broj & "'"))
    End Function

    <Fact>
    Public Sub GetCustDocs_PoslateUPoslednjih15DanaIliVraceneNaRazmenu()
        Dim skoro = Date.Today.AddDays(-3).ToString("yyyy-MM-dd"), davno = Date.Today.AddDays(-40).ToString("yyyy-MM-dd")
        ' Each string fills the middle of the VALUES list: "R-1', 3, '" & skoro gives ('R-1', 3,
        ' '<recent date>', 1), that is, number, EPDStatus, date and TipDokumenta.
        For Each d In {"R-1', 3, '" & skoro, "R-2', 13, '" & skoro, "R-3', 3, '" & davno, "R-4', 1, '" & skoro, "R-5', 3, '" & skoro, "R-6', 0, '" & davno}
            Sql("INSERT INTO Deklaracija (BrojDokumenta, EPDStatus, Datum, TipDokumenta) VALUES ('" & d & "', 1)")
        Next
        ' R-5 already has a CGTDoc row with TStatus 2. R-6 has DocStatus 3 and TStatus 0.
        Sql("INSERT INTO CGTDoc (DocNo, DocStatus, TStatus) VALUES ('R-5', 1, 2)")
        Sql("INSERT INTO CGTDoc (DocNo, DocStatus, TStatus) VALUES ('R-6', 3, 0)")
        Dim brojevi = razmena.GetCustDocs().vDokumentacija.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("BrojDokumenta")))
        ' R-1 (status 3) and R-2 (status 13) are recent. R-6 is old but is returned through its
        ' CGTDoc row. R-3 is too old, R-4 has EPDStatus 1, and R-5 is excluded by its row. Only
        ' "R-" numbers are kept because other tests leave rows behind.
        Assert.Equal({"R-1", "R-2", "R-6"}, brojevi.Where(Function(b) b.StartsWith("R-")).OrderBy(Function(b) b))
    End Sub

    ' Deklaracija snimljena jednom ima tip za razmenu; deklaracija i sazeta ne dele brojeve, pa se stanje jedne
    ' ne mesa sa drugom.
    <Fact>
    Public Sub NovaDeklaracijaISazeta_URazmeniSvakaPodSvojimBrojem()
        Dim d As New Documents.clsDeklaracija With {.Opis = "Razmena"}
        Call New clsJCIData().SnimiDeklaraciju(d)
        Dim s As New Documents.clsSazetaDeklaracija With {.Opis = "Razmena", .Postupak = 1}
        Call New clsSazetaData().SnimiSazetuDeklaraciju(s)
        ' EPDStatus 3 puts both documents in the exchange list, like R-1 above.
        Sql("UPDATE Deklaracija SET EPDStatus = 3 WHERE BrojDokumenta = '" & d.BrojDokumenta & "'")
        Sql("UPDATE SazetaDeklaracija SET EPDStatus = 3 WHERE BrojDokumenta = '" & s.BrojDokumenta & "'")
        ' No declaration shares its number with a summary declaration.
        Assert.Equal(0, CInt(Sql("SELECT COUNT(*) FROM Deklaracija d JOIN SazetaDeklaracija s ON s.BrojDokumenta = d.BrojDokumenta")))
        ' Reruns the query on each call, so the list reflects the latest status.
        Dim brojevi = Function() razmena.GetCustDocs().vDokumentacija.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("BrojDokumenta"))).ToList()
        Assert.Contains(s.BrojDokumenta, brojevi())
        ' Status 5 for the summary's number removes it from the list while the declaration stays.
        razmena.SaveCustDocStatus(s.BrojDokumenta, 5)
        Assert.Contains(d.BrojDokumenta, brojevi())
        Assert.DoesNotContain(s.BrojDokumenta, brojevi())
    End Sub

    <Fact>
    Public Sub GetCustumsDocument_IGetSummDecl()
        Sql("INSERT INTO Deklaracija (BrojDokumenta, Opis) VALUES ('R-7', N'Uvoz')")
        Sql("INSERT INTO DeklaracijaNaimenovanje (BrojDeklaracije, RedniBroj) VALUES ('R-7', 1)")
        Sql("INSERT INTO DeklaracijaObracun (BrojDeklaracije, NaimRBr, RedniBroj) VALUES ('R-7', 1, 1)")
        Sql("INSERT INTO NaimPrilozeneIsprave (BrojDeklaracije, NaimRBr, RedniBroj) VALUES ('R-7', 1, 1)")
        Dim dek = razmena.GetCustumsDocument("R-7")
        Assert.Equal("Uvoz", dek.Deklaracija(0).Opis)
        Assert.Equal({1, 1, 1}, {dek.DeklaracijaNaimenovanje.Count, dek.DeklaracijaObracun.Count, dek.NaimPrilozeneIsprave.Count})
        Sql("INSERT INTO SazetaDeklaracija (BrojDokumenta, Opis) VALUES ('R-8', N'Tranzit')")
        Sql("INSERT INTO SazetaDeklaracijaNaimenovanje (BrojDeklaracije, RedniBroj) VALUES ('R-8', 1)")
        Sql("INSERT INTO SpecifikacijaVozilaSD (BrojDeklaracije, RedniBroj) VALUES ('R-8', 1)")
        ' The recipient row belongs to the summary and is loaded into its data set.
        Sql("INSERT INTO ERPPrimalac (BrojDokumenta, OrgJedID, VrstaDokumentaID) VALUES ('R-8', '2', 2)")
        Dim sazeta = razmena.GetSummDecl("R-8")
        Assert.Equal("Tranzit", sazeta.SazetaDeklaracija(0).Opis)
        Assert.Equal(1, sazeta.SazetaDeklaracijaNaimenovanje.Count)
        Assert.Equal(1, sazeta.SpecifikacijaVozilaSD.Count)
        Assert.Equal("2", sazeta.ERPPrimalac(0).OrgJedID)
    End Sub

    ' Stanja u CGTDoc: snimanje statusa daje TStatus 2, otkazivanje novog 0 a postojeceg 1 (ceka azuriranje),
    ' potvrda 2/0 i odbija se drugi put.
    <Fact>
    Public Sub StanjaRazmene_SnimiOtkaziPotvrdiZaAzuriranje()
        razmena.SaveCustDocStatus("R-9", 5)
        Assert.Equal("5/2", Stanje("R-9"))
        ' Cancelling the existing row gives 3/1. Cancelling the unknown R-10 creates it as 3/0.
        razmena.CancelCustDoc("R-9")
        razmena.CancelCustDoc("R-10")
        Assert.Equal("3/1", Stanje("R-9"))
        Assert.Equal("3/0", Stanje("R-10"))
        ' Only rows with TStatus 1 are waiting for an update.
        Assert.Equal({"R-9"}, razmena.GetCDForStatusUpdate().CGTDoc.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("DocNo"))))
        ' Moves R-9 to TStatus 2 and returns a data set that holds the row.
        Assert.Equal(2, razmena.SetTStatusForCGTDoc("R-9").CGTDoc.FindByDocNo("R-9").TStatus)
        Assert.Equal("3/2", Stanje("R-9"))
        Assert.Equal(0, razmena.GetCDForStatusUpdate().CGTDoc.Count)
        ' Confirming gives 2/0 both for an existing row and for a new number.
        razmena.ConfirmCustDoc("R-9")
        razmena.ConfirmCustDoc("R-11")
        Assert.Equal("2/0", Stanje("R-9"))
        Assert.Equal("2/0", Stanje("R-11"))
        ' A row already at 2/0 cannot be confirmed again.
        Dim ex = Assert.Throws(Of Exception)(Sub() razmena.ConfirmCustDoc("R-9"))
        Assert.StartsWith("Ne možete podtvrditi dokument sa datim statusom!", ex.Message)
    End Sub

    <Fact>
    Public Sub GetCustDocType_VrstaPoslaPostupka()
        Sql("INSERT INTO PosaoPodvrsta (PodvrstaID, PosaoVrstaID, Sifra, Naziv) VALUES (940, 7, 'R', N'Razmena')")
        Sql("INSERT INTO PosaoPostupak (PostupakID, PodvrstaID, Naziv) VALUES (9400, 940, N'Uvoz')")
        ' The lookup follows PostupakID to PodvrstaID to PosaoVrstaID; an unknown procedure gives
        ' 0.
        Assert.Equal(7, razmena.GetCustDocType(9400))
        Assert.Equal(0, razmena.GetCustDocType(9401))
    End Sub

    ' Baza nedostupna: upis stanja razmene i KC statusa ne sme da prodje kao uspeh.
    <Fact>
    Public Sub BazaNedostupna_GreskaUpisaStizeDoPozivaoca()
        Dim kc As New clsKCData
        ' As the comment above says, each of these writes must raise the connection error rather
        ' than return as if it had succeeded.
        NalogPrevozneIspraveTests.BezServera(Baza, Sub() razmena.SaveCustDocStatus("X", 5), Sub() razmena.SetTStatusForCGTDoc("X"), Sub() razmena.CancelCustDoc("X"),
                    Sub() kc.ProveriDeklaracijuZaKC("X"), Sub() kc.KCDostavljen("X"), Sub() kc.KCNijeDostavljen("X"))
    End Sub

End Class
