''' <summary>
''' One stand-in for every data test: GeneralFunctions is shared, so the tests run one after the
''' other in this collection and each class points the connection strings at the stand-in.
''' </summary>
<CollectionDefinition("Baza")>
Public Class BazaKolekcija
    Implements ICollectionFixture(Of StandIn)
End Class

Public MustInherit Class BazaTest
    Protected ReadOnly Baza As StandIn

    Protected Sub New(ByVal baza As StandIn)
        Me.Baza = baza
        GeneralFunctions.ConnString = baza.ConnString
        GeneralFunctions.ConnStringMaster = baza.ConnStringMaster
        GeneralFunctions.NazivBaze = "Logistika"
    End Sub

    Protected Function Sql(ByVal tekst As String) As Object
        Return Baza.Izvrsi(Baza.ConnString, tekst)
    End Function
End Class
