Imports Logistic.General
Imports System.Data.SqlClient

Public Class clsKursnaListaData
    ''' <summary>
    ''' Picks the list whose DatumOD–DatumDO range contains Datum, with BETWEEN inclusive at both
    ''' ends, and takes the highest KursnaListaID when ranges overlap. If Datum equals one list's
    ''' DatumDO and the next list's DatumOD, both match and the later ID wins. A list with a null
    ''' DatumDO never satisfies BETWEEN, so a date covered only by that list returns an empty table.
    ''' </summary>
    Public Function UcitajKursnuListu(ByVal Datum As Date) As DataTable
        Dim dttKursnaLista As New DataTable("KursnaLista")
        Dim conn As New SqlClient.SqlConnection(GeneralFunctions.ConnString)
        Dim cmd As New SqlCommand

        cmd.Connection = conn
        Dim da As New SqlDataAdapter
        cmd.CommandText = "SELECT * FROM vKursnaLista  WHERE KursnaListaID = (SELECT max(KursnaListaID) FROM vKursnaLista WHERE @Datum BETWEEN DatumOD AND DatumDO) ORDER BY RB"
        cmd.Parameters.Clear()
        cmd.Parameters.Add("@Datum", SqlDbType.DateTime).Value = Datum
        da.SelectCommand = cmd
        da.Fill(dttKursnaLista)

        Return dttKursnaLista
    End Function


    ''' <summary>
    ''' Reads from the single list whose DatumDO is null and returns Kurs divided by VaziZa; for
    ''' example, Kurs 120 with VaziZa 100 gives 1.2. No matching row gives Nothing, which becomes 0.
    ''' More than one open list makes the subquery fail, and a VaziZa of 0 makes the division fail;
    ''' both errors are rethrown.
    ''' </summary>
    Public Function UcitajKursZaValutu(ByVal Valuta As String) As Decimal
        Dim conn As New SqlClient.SqlConnection(GeneralFunctions.ConnString)
        Dim cmd As New SqlCommand

        cmd.Connection = conn
        cmd.CommandText = "SELECT ISNULL(Kurs/VaziZa,0) FROM vKursnaLista  WHERE KursnaListaID = (SELECT KursnaListaID FROM KursnaLista WHERE DatumDO IS NULL) AND Valuta = @Valuta"
        cmd.Parameters.Clear()
        cmd.Parameters.Add("@Valuta", SqlDbType.NVarChar).Value = Valuta
        conn.Open()
        Try
            Dim Kurs As Decimal = cmd.ExecuteScalar
            Return Kurs
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Computes the same rate for the list in force on Datum. DatumOD is inclusive, DatumDO is
    ''' exclusive, and a null DatumDO counts as open-ended, so unlike UcitajKursnuListu this also
    ''' finds the open list.
    ''' </summary>
    Public Function UcitajKursZaValutuNaDan(ByVal Valuta As String, ByVal Datum As Date) As Decimal
        Dim conn As New SqlClient.SqlConnection(GeneralFunctions.ConnString)
        Dim cmd As New SqlCommand

        cmd.Connection = conn
        cmd.CommandText = "SELECT ISNULL(Kurs/VaziZa,0) FROM vKursnaLista  WHERE KursnaListaID = (SELECT KursnaListaID FROM KursnaLista WHERE @Datum >= DatumOD AND (@Datum<DatumDO OR DatumDO IS NULL)) AND Valuta = @Valuta"
        cmd.Parameters.Clear()
        cmd.Parameters.Add("@Valuta", SqlDbType.NVarChar).Value = Valuta
        cmd.Parameters.Add("@Datum", SqlDbType.DateTime).Value = Datum
        conn.Open()
        Try
            Dim Kurs As Decimal = cmd.ExecuteScalar
            Return Kurs
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
            conn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' First creates the header through usp_SnimiKursnuListu and reads the new KursnaListaID from
    ''' its output parameter. It then inserts each row of KursnaLista under that ID through
    ''' usp_SnimiKursnaListaOdnos. All calls share one transaction, so a failing row also rolls back
    ''' the header.
    ''' </summary>
    Public Sub SnimiKursnuListu(ByVal KursnaLista As DataTable, ByVal Verzija As Integer)
        Dim conn As New SqlClient.SqlConnection(GeneralFunctions.ConnString)
        Dim cmd As New SqlCommand
        conn.Open()
        Dim trans As SqlTransaction = conn.BeginTransaction()
        ' CommandType is set once and stays StoredProcedure for both procedure names used below.
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Connection = conn
        cmd.Transaction = trans

        Try
            cmd.CommandText = "usp_SnimiKursnuListu"

            cmd.Parameters.Clear()
            cmd.Parameters.Add("@Verzija", SqlDbType.BigInt).Value = Verzija
            Dim pKursnaListaID As New SqlClient.SqlParameter("@KursnaListaID", SqlDbType.Int)
            pKursnaListaID.Direction = ParameterDirection.Output

            cmd.Parameters.Add(pKursnaListaID)
            cmd.ExecuteNonQuery()

            ' The header ID must be read before the command is reused, because Parameters.Clear in
            ' the loop discards pKursnaListaID.
            Dim KursnaListaID As Integer = pKursnaListaID.Value

            cmd.CommandText = "usp_SnimiKursnaListaOdnos"
            ' Each row must have Valuta, Kurs, RB and VaziZa columns; a missing column throws
            ' inside the Try and rolls everything back. An empty table commits a header with no
            ' rows.
            For Each drwKursnaLista As DataRow In KursnaLista.Rows
                cmd.Parameters.Clear()
                cmd.Parameters.Add("@KursnaListaID", SqlDbType.Int).Value = KursnaListaID
                cmd.Parameters.Add("@Valuta", SqlDbType.VarChar).Value = drwKursnaLista("Valuta")
                cmd.Parameters.Add("@Kurs", SqlDbType.Decimal).Value = drwKursnaLista("Kurs")
                cmd.Parameters.Add("@RB", SqlDbType.Decimal).Value = drwKursnaLista("RB")
                cmd.Parameters.Add("@VaziZa", SqlDbType.Decimal).Value = drwKursnaLista("VaziZa")
                cmd.ExecuteNonQuery()
            Next

            trans.Commit()
        Catch ex As Exception
            trans.Rollback()
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
            conn.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' MAX over an empty table is NULL, so ISNULL makes the result 0 in that case.
    ''' </summary>
    Public Function DajMaxVerzijuKursnaLista() As Integer
        Dim conn As New SqlClient.SqlConnection(GeneralFunctions.ConnString)
        Dim cmd As New SqlCommand

        cmd.Connection = conn
        cmd.CommandText = "SELECT ISNULL(MAX(Verzija),0) FROM KursnaLista"
        cmd.Parameters.Clear()
        conn.Open()
        Try
            Dim Verzija As Integer = cmd.ExecuteScalar
            Return Verzija
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Here MAX has no ISNULL, so an empty KursnaLista makes ExecuteScalar return DBNull. The
    ''' conversion to Date then fails, and the error is rethrown with its message.
    ''' </summary>
    Public Function DajMaxDatumKursnaLista() As Date
        Dim conn As New SqlClient.SqlConnection(GeneralFunctions.ConnString)
        Dim cmd As New SqlCommand

        cmd.Connection = conn
        cmd.CommandText = "SELECT MAX(DatumOD) FROM KursnaLista"
        cmd.Parameters.Clear()
        conn.Open()
        Try
            Dim Datum As Date = cmd.ExecuteScalar
            Return Datum
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
            conn.Dispose()
        End Try
    End Function
End Class
