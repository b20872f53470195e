' Reads and writes CT2 documents in SQL Server: a header row in CT2 and numbered detail rows in
' CT2BIS, both keyed by BrojDokumenta. UcitajCT2 fills both tables of a DSCT2 for one number.
' SnimiCT2 saves the header through usp_SnimiCT2, takes back any number the procedure assigns and
' the new Izmena value, removes surplus CT2BIS rows and saves each remaining item, all in one
' transaction. UcitajBrojCT2ZaDeklaraciju finds the CT2 number recorded against a declaration
' number in BrojOriginalDokumenta. Each method builds its own connection from ConnString and
' closes it before returning.
Imports System.Data.SqlClient
Imports Logistic.General
Imports Logistic.Documents


Public Class clsCT2Data
    ''' <summary>
    ''' Returns a DSCT2 whose CT2 and CT2BIS tables hold the rows for one document number; an
    ''' unknown number gives two empty tables, not an error. The connection is never opened here
    ''' because SqlDataAdapter.Fill opens a closed connection itself and closes it again after each
    ''' call.
    ''' </summary>
    Public Function UcitajCT2(ByVal BrojDokumenta As String) As DSCT2
        Dim conn As New SqlConnection(ConnString)
        Dim comm As New SqlCommand
        Dim adp As New SqlDataAdapter
        Dim ds As New DSCT2

        comm.Connection = conn

        Try
            comm.CommandText = "SELECT * FROM CT2 WHERE BrojDokumenta = @BrojDokumenta"
            comm.Parameters.Clear()
            comm.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDokumenta
            adp.SelectCommand = comm
            adp.Fill(ds.CT2)

            ' The @BrojDokumenta parameter added above stays on the command, so the detail query
            ' reuses it without adding it again.
            comm.CommandText = "SELECT * FROM CT2BIS WHERE BrojDokumenta = @BrojDokumenta"
            adp.SelectCommand = comm
            adp.Fill(ds.CT2BIS)

            Return ds
        Catch ex As System.Exception
            ' Failures are rethrown as a plain Exception that keeps the original message and the
            ' original's inner exception.
            Throw New System.Exception(ex.Message, ex.InnerException)
        Finally
            conn.Close()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Saves one CT2 document and its CT2BIS items as a unit: the header first, then removal of
    ''' detail rows beyond the item count, then each item. Any failure rolls back all three steps
    ''' and rethrows with the message only.
    ''' </summary>
    Public Sub SnimiCT2(ByVal objCT2 As clsCT2)
        Dim conn As New SqlConnection(ConnString)
        Dim comm As New SqlCommand
        Dim param As SqlParameter
        Dim tran As SqlTransaction
        Dim izmena As SqlParameter
        comm.CommandType = CommandType.StoredProcedure
        comm.CommandText = "usp_SnimiCT2"

        Try
            conn.Open()
            comm.Connection = conn
            ' tran stays Nothing if Open fails, which is why the rollback in the Catch block
            ' checks it first.
            tran = conn.BeginTransaction()
            comm.Parameters.Clear()

            ' InputOutput with size 14 so the procedure can hand back a document number; when
            ' objCT2 has none yet, the value returned here becomes its number after the call.
            param = comm.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar, 14)
            param.Direction = ParameterDirection.InputOutput
            param.Value = objCT2.BrojDokumenta

            comm.Parameters.Add("@BrojOriginalDokumenta", SqlDbType.NVarChar).Value = objCT2.BrojOriginalDokumenta
            comm.Parameters.Add("@OrgJedID", SqlDbType.NVarChar).Value = objCT2.OrgJedID
            comm.Parameters.Add("@KorisnikID", SqlDbType.NVarChar).Value = objCT2.KorisnikID
            comm.Parameters.Add("@Pozicija", SqlDbType.NVarChar).Value = objCT2.Pozicija
            comm.Parameters.Add("@Opis", SqlDbType.NVarChar).Value = objCT2.Opis
            comm.Parameters.Add("@VrstaDokumentaID", SqlDbType.Int).Value = objCT2.VrstaDokumentaID
            comm.Parameters.Add("@TipDokumenta", SqlDbType.Int).Value = objCT2.TipDokumenta
            comm.Parameters.Add("@Datum", SqlDbType.DateTime).Value = objCT2.Datum
            ' Datum2 is always the local clock at the moment of saving, never a value taken from
            ' the object.
            comm.Parameters.Add("@Datum2", SqlDbType.DateTime).Value = DateTime.Now
            comm.Parameters.Add("@Postupak", SqlDbType.Int).Value = objCT2.Postupak
            comm.Parameters.Add("@Napomena", SqlDbType.NVarChar).Value = objCT2.Napomena

            ' Izmena carries into the procedure the row version the caller last read, and receives
            ' the value the procedure writes back, which then replaces objCT2.Izmena.
            izmena = New SqlParameter("@Izmena", SqlDbType.Timestamp)
            izmena.Direction = ParameterDirection.InputOutput
            izmena.Value = objCT2.Izmena
            comm.Parameters.Add(izmena)

            'TABELA
            comm.Parameters.Add("@RUB1P1", SqlDbType.NVarChar).Value = objCT2.RUB1P1
            comm.Parameters.Add("@RUB1P2", SqlDbType.NVarChar).Value = objCT2.RUB1P2
            comm.Parameters.Add("@RUB1P3", SqlDbType.NVarChar).Value = objCT2.RUB1P3
            comm.Parameters.Add("@RUB1P4", SqlDbType.NVarChar).Value = objCT2.RUB1P4
            comm.Parameters.Add("@RUB2P1", SqlDbType.NVarChar).Value = objCT2.RUB2P1
            comm.Parameters.Add("@RUB2P2", SqlDbType.NVarChar).Value = objCT2.RUB2P2
            comm.Parameters.Add("@RUB2P3", SqlDbType.NVarChar).Value = objCT2.RUB2P3
            comm.Parameters.Add("@RUB2P4", SqlDbType.NVarChar).Value = objCT2.RUB2P4
            comm.Parameters.Add("@RUB3P1", SqlDbType.NVarChar).Value = objCT2.RUB3P1
            comm.Parameters.Add("@RUB3P2", SqlDbType.NVarChar).Value = objCT2.RUB3P2
            comm.Parameters.Add("@RUB3P3", SqlDbType.NVarChar).Value = objCT2.RUB3P3
            comm.Parameters.Add("@RUB3P4", SqlDbType.NVarChar).Value = objCT2.RUB3P4
            comm.Parameters.Add("@RUB3P5", SqlDbType.NVarChar).Value = objCT2.RUB3P5
            comm.Parameters.Add("@RUB3P6", SqlDbType.NVarChar).Value = objCT2.RUB3P6
            comm.Parameters.Add("@RUB4P1", SqlDbType.NVarChar).Value = objCT2.RUB4P1
            comm.Parameters.Add("@RUB4P2", SqlDbType.NVarChar).Value = objCT2.RUB4P2
            comm.Parameters.Add("@RUB5P1", SqlDbType.NVarChar).Value = objCT2.RUB5P1
            comm.Parameters.Add("@RUB5P2", SqlDbType.NVarChar).Value = objCT2.RUB5P2
            comm.Parameters.Add("@RUB5P3", SqlDbType.NVarChar).Value = objCT2.RUB5P3
            comm.Parameters.Add("@RUB5P4", SqlDbType.NVarChar).Value = objCT2.RUB5P4
            comm.Parameters.Add("@RUB5P5", SqlDbType.NVarChar).Value = objCT2.RUB5P5
            comm.Parameters.Add("@RUB5P6", SqlDbType.NVarChar).Value = objCT2.RUB5P6
            comm.Parameters.Add("@RUB6P1", SqlDbType.NVarChar).Value = objCT2.RUB6P1
            comm.Parameters.Add("@RUB7P1", SqlDbType.NVarChar).Value = objCT2.RUB7P1
            comm.Parameters.Add("@RUB8P1", SqlDbType.NVarChar).Value = objCT2.RUB8P1
            comm.Parameters.Add("@RUB9P1", SqlDbType.NVarChar).Value = objCT2.RUB9P1
            comm.Parameters.Add("@RUB10P1", SqlDbType.NVarChar).Value = objCT2.RUB10P1
            comm.Parameters.Add("@RUB11P1", SqlDbType.NVarChar).Value = objCT2.RUB11P1
            comm.Parameters.Add("@RUB12P1", SqlDbType.NVarChar).Value = objCT2.RUB12P1
            comm.Parameters.Add("@RUB12P2", SqlDbType.NVarChar).Value = objCT2.RUB12P2
            comm.Parameters.Add("@RUB12P3", SqlDbType.NVarChar).Value = objCT2.RUB12P3
            comm.Parameters.Add("@RUB12P4", SqlDbType.NVarChar).Value = objCT2.RUB12P4
            comm.Parameters.Add("@RUB12P5", SqlDbType.NVarChar).Value = objCT2.RUB12P5
            comm.Parameters.Add("@RUB12P6", SqlDbType.NVarChar).Value = objCT2.RUB12P6
            comm.Parameters.Add("@RUB12P7", SqlDbType.NVarChar).Value = objCT2.RUB12P7
            comm.Parameters.Add("@RUB13P1", SqlDbType.NVarChar).Value = objCT2.RUB13P1
            comm.Parameters.Add("@RUB13P2", SqlDbType.NVarChar).Value = objCT2.RUB13P2
            comm.Parameters.Add("@RUB13P3", SqlDbType.NVarChar).Value = objCT2.RUB13P3
            comm.Parameters.Add("@RUB13P4", SqlDbType.NVarChar).Value = objCT2.RUB13P4
            comm.Parameters.Add("@RUB13P5", SqlDbType.NVarChar).Value = objCT2.RUB13P5

            ' The transaction must be set before executing; the same command object, and so the
            ' same transaction, is reused for the delete and for every item save below.
            comm.Transaction = tran
            comm.ExecuteNonQuery()

            ' Only a new document takes its number from the procedure; an existing number is left
            ' as the caller gave it. Both this number and Izmena are written to objCT2 before the
            ' commit.
            If objCT2.BrojDokumenta = "" Then
                objCT2.BrojDokumenta = comm.Parameters("@BrojDokumenta").Value
            End If
            objCT2.Izmena = izmena.Value


            comm.CommandType = CommandType.Text
            ' Rows are taken to be numbered from 1 to the item count: with 3 items in
            ' objCT2.CT2BIS, stored rows with RedniBroj 4, 5 and upward are deleted, and rows 1 to
            ' 3 are left for the procedure to write. An empty collection deletes every detail row
            ' of the document.
            comm.CommandText = "DELETE CT2BIS WHERE BrojDokumenta=@BrojDokumenta AND RedniBroj>@RedniBroj"
            comm.Parameters.Clear()
            comm.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = objCT2.BrojDokumenta
            comm.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = objCT2.CT2BIS.Count
            comm.ExecuteNonQuery()

            For Each objCT2BIS As clsCT2BIS In objCT2.CT2BIS
                ' Each item is stamped with the header's number, which matters for a new document
                ' whose number was only just assigned.
                objCT2BIS.BrojDokumenta = objCT2.BrojDokumenta
                comm.CommandType = CommandType.StoredProcedure
                comm.CommandText = "usp_SnimiCT2BIS"
                ' Parameters are cleared for every item, so the header's and the delete's
                ' parameters never reach usp_SnimiCT2BIS.
                comm.Parameters.Clear()
                comm.Parameters.Add("@BrojDokumenta", SqlDbType.NVarChar).Value = objCT2BIS.BrojDokumenta
                comm.Parameters.Add("@RedniBroj", SqlDbType.NVarChar).Value = objCT2BIS.RedniBroj

                'TABELA
                comm.Parameters.Add("@RUB6P1", SqlDbType.NVarChar).Value = objCT2BIS.RUB6P1
                comm.Parameters.Add("@RUB7P1", SqlDbType.NVarChar).Value = objCT2BIS.RUB7P1
                comm.Parameters.Add("@RUB8P1", SqlDbType.NVarChar).Value = objCT2BIS.RUB8P1
                comm.Parameters.Add("@RUB9P1", SqlDbType.NVarChar).Value = objCT2BIS.RUB9P1
                comm.Parameters.Add("@RUB10P1", SqlDbType.NVarChar).Value = objCT2BIS.RUB10P1
                comm.Parameters.Add("@RUB11P1", SqlDbType.NVarChar).Value = objCT2BIS.RUB11P1
                comm.Parameters.Add("@RUB12P1", SqlDbType.NVarChar).Value = objCT2BIS.RUB12P1
                comm.Parameters.Add("@RUB12P2", SqlDbType.NVarChar).Value = objCT2BIS.RUB12P2
                comm.Parameters.Add("@RUB12P3", SqlDbType.NVarChar).Value = objCT2BIS.RUB12P3
                comm.Parameters.Add("@RUB12P4", SqlDbType.NVarChar).Value = objCT2BIS.RUB12P4
                comm.Parameters.Add("@RUB12P5", SqlDbType.NVarChar).Value = objCT2BIS.RUB12P5
                comm.Parameters.Add("@RUB12P6", SqlDbType.NVarChar).Value = objCT2BIS.RUB12P6
                comm.Parameters.Add("@RUB12P7", SqlDbType.NVarChar).Value = objCT2BIS.RUB12P7
                comm.Parameters.Add("@RUB13P1", SqlDbType.NVarChar).Value = objCT2BIS.RUB13P1
                comm.Parameters.Add("@RUB13P2", SqlDbType.NVarChar).Value = objCT2BIS.RUB13P2
                comm.Parameters.Add("@RUB13P3", SqlDbType.NVarChar).Value = objCT2BIS.RUB13P3
                comm.Parameters.Add("@RUB13P4", SqlDbType.NVarChar).Value = objCT2BIS.RUB13P4
                comm.Parameters.Add("@RUB13P5", SqlDbType.NVarChar).Value = objCT2BIS.RUB13P5

                comm.ExecuteNonQuery()
            Next

            tran.Commit()
        Catch ex As System.Exception
            If tran IsNot Nothing Then tran.Rollback()
            Throw New System.Exception(ex.Message)
        Finally
            comm.Dispose()
            conn.Close()

        End Try
    End Sub

    ''' <summary>
    ''' Returns the BrojDokumenta of a CT2 whose BrojOriginalDokumenta equals the given declaration
    ''' number. ExecuteScalar takes the first column of the first row, so several matches still give
    ''' one number and no match gives Nothing.
    ''' </summary>
    Public Function UcitajBrojCT2ZaDeklaraciju(ByVal BrojDeklaracije As String) As String
        Dim conn As New SqlConnection(ConnString)
        Dim comm As New SqlCommand
        Dim retVal As String = ""

        comm.Connection = conn

        Try
            comm.CommandText = "SELECT BrojDokumenta FROM CT2 WHERE BrojOriginalDokumenta = @BrojDokumenta"
            comm.Parameters.Clear()
            comm.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDeklaracije
            conn.Open()
            retVal = comm.ExecuteScalar()
            Return retVal
        Catch ex As System.Exception
            Throw New System.Exception(ex.Message, ex.InnerException)
        Finally
            conn.Close()
        End Try
    End Function
End Class
