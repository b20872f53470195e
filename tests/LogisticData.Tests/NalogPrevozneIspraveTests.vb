Imports System.Net
Imports System.Net.Sockets

<Collection("Baza")>
Public Class NalogPrevozneIspraveTests
    Inherits BazaTest

    Public Sub New(ByVal baza As StandIn)
        MyBase.New(baza)
    End Sub

    <Fact>
    Public Sub CIM_SnimiUcitajBrojZaDeklaraciju()
        Dim podaci As New clsCIMData
        ' An empty BrojDokumenta makes SnimiCIM assign a number and write it into the object.
        ' BrojOriginalDokumenta is the declaration number that UcitajBrojCIMZaDeklaraciju later
        ' searches by.
        Dim cim As New Documents.clsCIM With {.BrojDokumenta = "", .BrojOriginalDokumenta = "JCI-CIM", .Datum = Date.Today, .RUB1P1 = "Posiljalac", .RUB59P1 = "kraj"}
        podaci.SnimiCIM(cim)
        Assert.False(String.IsNullOrEmpty(cim.BrojDokumenta))
        Dim red = podaci.UcitajCIM(cim.BrojDokumenta).CIM(0)
        Assert.Equal("Posiljalac", red.RUB1P1)
        Assert.Equal("kraj", red.RUB59P1)
        ' Searching by declaration number returns the CIM's own number, and an unknown declaration
        ' returns Nothing.
        Assert.Equal(cim.BrojDokumenta, podaci.UcitajBrojCIMZaDeklaraciju("JCI-CIM"))
        Assert.Null(podaci.UcitajBrojCIMZaDeklaraciju("JCI-nema"))
    End Sub

    <Fact>
    Public Sub SnimiCIM_PonovoZadrzavaBrojIVracaNovuVerzijuReda()
        Dim podaci As New clsCIMData
        Dim cim As New Documents.clsCIM With {.Datum = Date.Today, .RUB2P1 = "staro"}
        podaci.SnimiCIM(cim)
        ' After a save, Izmena holds 8 bytes. Every later save changes it and makes it equal to
        ' the stored row's Izmena, so the object always carries the current row version.
        Dim broj = cim.BrojDokumenta, prva = cim.Izmena
        Assert.Equal(8, prva.Length)
        cim.RUB2P1 = "novo"
        podaci.SnimiCIM(cim)
        ' Saving again updates the same document and keeps the number allocated by the first save.
        Assert.Equal(broj, cim.BrojDokumenta)
        Assert.NotEqual(prva, cim.Izmena)
        Dim red = podaci.UcitajCIM(broj).CIM(0)
        Assert.Equal("novo", red.RUB2P1)
        Assert.Equal(cim.Izmena, red.Izmena)
    End Sub

    <Fact>
    Public Sub CMR_SnimiUcitajBrojZaDeklaraciju()
        Dim podaci As New clsCMRData
        Dim cmr As New Documents.clsCMR With {.BrojDokumenta = "", .BrojOriginalDokumenta = "JCI-CMR", .Datum = Date.Today, .RUB1P1 = "Posiljalac", .RUBCMRP1 = "CMR"}
        podaci.SnimiCMR(cmr)
        Assert.Equal("CMR", podaci.UcitajCMR(cmr.BrojDokumenta).CMR(0).RUBCMRP1)
        Assert.Equal(cmr.BrojDokumenta, podaci.UcitajBrojCMRZaDeklaraciju("JCI-CMR"))
    End Sub

    <Fact>
    Public Sub CT2_SnimiSaDodatnimListovimaPaIhSkracuje()
        Dim podaci As New clsCT2Data
        Dim ct2 As New Documents.clsCT2 With {.BrojDokumenta = "", .BrojOriginalDokumenta = "JCI-CT2", .Datum = Date.Today, .RUB1P1 = "Izvoznik"}
        For i As Integer = 1 To 3
            ' Three additional sheets are numbered 1 to 3. Saving stamps each of them with the
            ' parent's new number, which is checked on the third sheet.
            ct2.CT2BIS.Add(New Documents.clsCT2BIS With {.RedniBroj = i, .RUB6P1 = "list " & i})
        Next
        podaci.SnimiCT2(ct2)
        Assert.Equal(ct2.BrojDokumenta, ct2.CT2BIS(2).BrojDokumenta)
        Assert.Equal(3, podaci.UcitajCT2(ct2.BrojDokumenta).CT2BIS.Count)
        ' Sheets 2 and 3 are removed from the list before saving again. The reload must show them
        ' deleted from the database, not just sheet 1 updated.
        ct2.CT2BIS.RemoveRange(1, 2)
        ct2.CT2BIS(0).RUB6P1 = "jedini"
        podaci.SnimiCT2(ct2)
        Dim ds = podaci.UcitajCT2(ct2.BrojDokumenta)
        Assert.Equal("Izvoznik", ds.CT2(0).RUB1P1)
        Assert.Equal(1, ds.CT2BIS.Count)
        Assert.Equal("jedini", ds.CT2BIS(0).RUB6P1)
        Assert.Equal(ct2.BrojDokumenta, podaci.UcitajBrojCT2ZaDeklaraciju("JCI-CT2"))
    End Sub

    <Fact>
    Public Sub EUR_SnimiSaDodatnimListovimaPaIhSkracuje()
        Dim podaci As New clsEURData
        Dim eur As New Documents.clsEUR With {.BrojDokumenta = "", .BrojOriginalDokumenta = "JCI-EUR", .Datum = Date.Today, .RUB1P1 = "Izvoznik"}
        eur.EURBIS.Add(New Documents.clsEURBIS With {.RedniBroj = 1, .RUBSIG1 = "potpis 1"})
        eur.EURBIS.Add(New Documents.clsEURBIS With {.RedniBroj = 2, .RUBSIG1 = "potpis 2"})
        podaci.SnimiEUR(eur)
        Assert.Equal(2, podaci.UcitajEUR(eur.BrojDokumenta).EURBIS.Count)
        ' For EUR, removing the second sheet and saving again must also delete it from the
        ' database while the first sheet stays.
        eur.EURBIS.RemoveAt(1)
        podaci.SnimiEUR(eur)
        Dim ds = podaci.UcitajEUR(eur.BrojDokumenta)
        Assert.Equal("Izvoznik", ds.EUR(0).RUB1P1)
        Assert.Equal(1, ds.EURBIS.Count)
        Assert.Equal("potpis 1", ds.EURBIS(0).RUBSIG1)
        Assert.Equal(eur.BrojDokumenta, podaci.UcitajBrojEURZaDeklaraciju("JCI-EUR"))
    End Sub

    <Fact>
    Public Sub EURCN_SnimiUcitajBrojZaDeklaraciju()
        Dim podaci As New clsEURCNData
        Dim eurcn As New Documents.clsEURCN With {.BrojDokumenta = "", .BrojOriginalDokumenta = "JCI-EURCN", .Datum = Date.Today, .RUB0P1 = "0", .RUB3P15 = "15"}
        podaci.SnimiEURCN(eurcn)
        Assert.Equal("15", podaci.UcitajEURCN(eurcn.BrojDokumenta).EURCN(0).RUB3P15)
        Assert.Equal(eurcn.BrojDokumenta, podaci.UcitajBrojEURCNZaDeklaraciju("JCI-EURCN"))
    End Sub

    <Fact>
    Public Sub FBL_SnimiUcitaj()
        Dim podaci As New clsFBLData
        Dim fbl As New Documents.clsFBL With {.BrojDokumenta = "", .Datum = Date.Today, .R1P1 = "Posiljalac", .R18P5 = "kraj"}
        podaci.SnimiFBL(fbl)
        ' FBL saves also return an 8-byte Izmena, the same as CIM.
        Assert.Equal(8, fbl.Izmena.Length)
        Dim red = podaci.UcitajFBL(fbl.BrojDokumenta).FBL(0)
        Assert.Equal("Posiljalac", red.R1P1)
        Assert.Equal("kraj", red.R18P5)
    End Sub

    ''' <summary>
    ''' Runs each call with ConnString at a port of 127.0.0.1 where nothing listens: each must fail
    ''' with the connection error, not with a NullReferenceException from the rollback.
    ''' </summary>
    Friend Shared Sub BezServera(ByVal baza As StandIn, ParamArray pozivi() As Action)
        ' Binding to port 0 gets a free port from the OS. Stopping the listener at once leaves
        ' that port with nothing listening, so connection attempts are refused.
        Dim slusalac As New TcpListener(IPAddress.Loopback, 0)
        slusalac.Start()
        Dim port = CType(slusalac.LocalEndpoint, IPEndPoint).Port
        slusalac.Stop()
        ' Pooling=false makes every call open a fresh connection, and Connect Timeout=2 keeps each
        ' failure short.
        GeneralFunctions.ConnString = "Data Source=127.0.0.1," & port & ";Initial Catalog=Logistika;User ID=sa;Password=sa;Pooling=false;Connect Timeout=2"
        Try
            ' Each action must throw, and the exception it throws must not be a
            ' NullReferenceException.
            Assert.All(pozivi, Sub(poziv) Assert.IsNotType(Of NullReferenceException)(Assert.ThrowsAny(Of Exception)(poziv)))
        Finally
            ' ConnString is shared static state, so it is restored even when an assert fails.
            ' Otherwise later tests in the collection would lose the database.
            GeneralFunctions.ConnString = baza.ConnString
        End Try
    End Sub

    <Fact>
    Public Sub Snimi_BezServeraJavljaGreskuVeze()
        ' Empty document objects are passed in, and each save must still end in the connection
        ' error.
        BezServera(Baza, Sub() Call New clsCIMData().SnimiCIM(New Documents.clsCIM),
                   Sub() Call New clsCT2Data().SnimiCT2(New Documents.clsCT2),
                   Sub() Call New clsEURData().SnimiEUR(New Documents.clsEUR),
                   Sub() Call New clsFBLData().SnimiFBL(New Documents.clsFBL))
    End Sub

End Class
