' Looks up entered declaration items by text in RUB31P4, and the attached documents of one item,
' returning each result as an untyped DataTable.
Imports System.Data.SqlClient
Imports Logistic.General

Public Class clsUnetaNaimenovanjaData

    ''' <summary>
    ''' Matches rows whose RUB31P4 contains Filter anywhere; Nothing is sent as an empty string,
    ''' which matches every row with a non-null RUB31P4. Characters such as % and _ in Filter act as
    ''' LIKE wildcards. Unlike the other loaders, errors are not wrapped here.
    ''' </summary>
    Public Function UcitajNaimenovanja(ByVal Filter As String) As DataTable
        Dim Naimenovanja As New DataTable("Naimenovanja")
        Dim AdpNaimenovanja As New SqlDataAdapter
        Dim conn As New SqlConnection(ConnString)
        Dim comm As New SqlCommand

        comm.Connection = conn
        comm.CommandText = "SELECT BrojDeklaracije,RedniBroj,RUB31P1,RUB31P3,RUB31P4,RUB33P1,RUB33P2,RUB33P1+RUB33P2 as TarifnaOznaka FROM DeklaracijaNaimenovanje WHERE RUB31P4 LIKE '%' + @Filter + '%'"
        comm.Parameters.Clear()
        comm.Parameters.Add("@Filter", SqlDbType.NVarChar).Value = If(Filter, "")
        AdpNaimenovanja.SelectCommand = comm
        AdpNaimenovanja.Fill(Naimenovanja)

        Return Naimenovanja
    End Function

    ''' <summary>
    ''' Selects the NaimPrilozeneIsprave rows for one declaration number and one item number
    ''' (NaimRBr). Fill opens and closes the connection, and errors are not wrapped.
    ''' </summary>
    Public Function UcitajIsprave(ByVal BrojDeklaracije As String, ByVal NaimenovanjeRBr As Integer) As DataTable
        Dim PrilozeneIsprave As New DataTable("PrilozeneIsprave")
        Dim AdpPrilozeneIsprave As New SqlDataAdapter
        Dim conn As New SqlConnection(ConnString)
        Dim comm As New SqlCommand

        comm.Connection = conn
        comm.CommandText = "SELECT * FROM NaimPrilozeneIsprave WHERE BrojDeklaracije=@BrojDeklaracije AND NaimRBr=@NaimRBr"
        comm.Parameters.Clear()
        comm.Parameters.Add("@BrojDeklaracije", SqlDbType.VarChar).Value = BrojDeklaracije
        comm.Parameters.Add("@NaimRBr", SqlDbType.Int).Value = NaimenovanjeRBr

        AdpPrilozeneIsprave.SelectCommand = comm
        AdpPrilozeneIsprave.Fill(PrilozeneIsprave)

        Return PrilozeneIsprave
    End Function

End Class
