' Reads and writes DCV documents against SQL Server through SqlClient. Each document is a header
' row in table DCV plus numbered item rows in DCVBIS. Loading fills both tables of the typed
' dataset dsDCV for one document number. Saving takes a clsDCV object and, in one transaction,
' first trims surplus item rows, then saves the header through usp_SnimiDCV and then each item
' through usp_SnimiDCVBIS. The header must be saved before the items because it can return a newly
' assigned document number that the items then carry. A third method finds a DCV's number from the
' number of the declaration it was made for.
Imports System.Data.SqlClient
Imports Logistic.General
Imports Logistic.Documents


''' <summary>
''' Keeps no state between calls: each method builds and closes its own connection from ConnString,
''' so one instance can serve any number of calls.
''' </summary>
Public Class clsDCVData


    ''' <summary>
    ''' Returns a dsDCV whose DCV and DCVBIS tables hold the rows for BrojDokumenta; an unknown
    ''' number gives empty tables, not an error.
    ''' </summary>
    Public Function UcitajDCV(BrojDokumenta As String) As dsDCV
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim sda As New SqlDataAdapter
        Dim ds As New dsDCV
        cmd.Connection = cn
        Try
            cmd.CommandText = "SELECT * FROM DCV WHERE BrojDokumenta = @BrojDokumenta"
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDokumenta
            sda.SelectCommand = cmd
            ' Fill opens the closed connection itself and closes it again after each call, which
            ' is why this method never calls Open.
            sda.Fill(ds.DCV)
            ' Only the query text changes; the @BrojDokumenta parameter added above stays on cmd,
            ' so the item rows are selected by the same number as the header.
            cmd.CommandText = "SELECT * FROM DCVBIS WHERE BrojDokumenta = @BrojDokumenta"
            sda.SelectCommand = cmd
            sda.Fill(ds.DCVBIS)
            ' Returning from inside Try still runs Finally, so the connection is released before
            ' the caller gets the dataset.
            Return ds
        Catch ex As Exception
            ' Callers receive a plain Exception with the same message; the caught exception itself
            ' is not attached as its inner exception.
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            cn.Close()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Saves the whole document as one unit: either the trim, the header and every item are
    ''' written, or the rollback leaves the database as it was. When DCV.BrojDokumenta is empty on
    ''' entry, the number produced by usp_SnimiDCV is written back into DCV and into each of its
    ''' items, so the caller sees it after return.
    ''' </summary>
    Public Sub SnimiDCV(DCV As Documents.clsDCV)
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim cmdBIS As New SqlCommand
        Dim cmdOBRISI As New SqlCommand
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "usp_SnimiDCV"
        Dim tran As SqlTransaction

        Dim prmBrojDokumenta As SqlParameter
        Try
            cn.Open()
            cmd.Connection = cn
            ' Every command on this connection must be enlisted in tran before it runs. SqlClient
            ' refuses commands without the pending transaction.
            tran = cn.BeginTransaction

            'Brisanje stavki kojih ima više
            cmdOBRISI.CommandText = "DELETE DCVBIS WHERE BrojDokumenta=@BrojDokumenta AND RedniBroj>@RedniBroj"
            cmdOBRISI.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = DCV.DCVBIS.Count
            cmdOBRISI.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = DCV.BrojDokumenta
            cmdOBRISI.Connection = cn
            cmdOBRISI.Transaction = tran
            cmdOBRISI.ExecuteNonQuery()

            'Snimanje Glave DCV-a
            cmd.Parameters.Clear()
            ' InputOutput lets usp_SnimiDCV send a document number back in this parameter; the
            ' size of 14 caps the returned number at 14 characters.
            prmBrojDokumenta = cmd.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar, 14)
            prmBrojDokumenta.Direction = ParameterDirection.InputOutput
            prmBrojDokumenta.Value = DCV.BrojDokumenta
            cmd.Parameters.Add("@BrojOriginalDokumenta", SqlDbType.NVarChar).Value = DCV.BrojOriginalDokumenta
            cmd.Parameters.Add("@OrgJedID", SqlDbType.NVarChar).Value = DCV.OrgJedID
            cmd.Parameters.Add("@KorisnikID", SqlDbType.NVarChar).Value = DCV.KorisnikID
            cmd.Parameters.Add("@Pozicija", SqlDbType.NVarChar).Value = DCV.Pozicija
            cmd.Parameters.Add("@Opis", SqlDbType.NVarChar).Value = DCV.Opis
            cmd.Parameters.Add("@VrstaDokumentaID", SqlDbType.Int).Value = DCV.VrstaDokumentaID
            cmd.Parameters.Add("@TipDokumenta", SqlDbType.Int).Value = DCV.TipDokumenta
            cmd.Parameters.Add("@Datum", SqlDbType.DateTime).Value = DCV.Datum
            ' Datum2 is stamped with the local clock at save time rather than taken from the
            ' document.
            cmd.Parameters.Add("@Datum2", SqlDbType.DateTime).Value = Date.Now
            cmd.Parameters.Add("@Postupak", SqlDbType.Int).Value = DCV.Postupak
            cmd.Parameters.Add("@RUB1P1", SqlDbType.NVarChar).Value = DCV.RUB1P1
            cmd.Parameters.Add("@RUB1P2", SqlDbType.NVarChar).Value = DCV.RUB1P2
            cmd.Parameters.Add("@RUB1P3", SqlDbType.NVarChar).Value = DCV.RUB1P3
            cmd.Parameters.Add("@RUB2P1", SqlDbType.NVarChar).Value = DCV.RUB2P1
            cmd.Parameters.Add("@RUB2P2", SqlDbType.NVarChar).Value = DCV.RUB2P2
            cmd.Parameters.Add("@RUB2P3", SqlDbType.NVarChar).Value = DCV.RUB2P3
            cmd.Parameters.Add("@RUB2P4", SqlDbType.NVarChar).Value = DCV.RUB2P4
            cmd.Parameters.Add("@RUB2P5", SqlDbType.NVarChar).Value = DCV.RUB2P5
            cmd.Parameters.Add("@RUB2P6", SqlDbType.NVarChar).Value = DCV.RUB2P6
            cmd.Parameters.Add("@RSBP1", SqlDbType.NVarChar).Value = DCV.RUBSBP1
            cmd.Parameters.Add("@RUB3P1", SqlDbType.NVarChar).Value = DCV.RUB3P1
            cmd.Parameters.Add("@RUB4P1", SqlDbType.NVarChar).Value = DCV.RUB4P1
            cmd.Parameters.Add("@RUB5P1", SqlDbType.NVarChar).Value = DCV.RUB5P1
            cmd.Parameters.Add("@RUB5P2", SqlDbType.NVarChar).Value = DCV.RUB5P2
            cmd.Parameters.Add("@RUB6P1", SqlDbType.NVarChar).Value = DCV.RUB6P1
            cmd.Parameters.Add("@RUB7P1", SqlDbType.NVarChar).Value = DCV.RUB7P1
            cmd.Parameters.Add("@RUB7A1", SqlDbType.NVarChar).Value = DCV.RUB7A1
            cmd.Parameters.Add("@RUB7A2", SqlDbType.NVarChar).Value = DCV.RUB7A2
            cmd.Parameters.Add("@RUB7B1", SqlDbType.NVarChar).Value = DCV.RUB7B1
            cmd.Parameters.Add("@RUB7B2", SqlDbType.NVarChar).Value = DCV.RUB7B2
            cmd.Parameters.Add("@RUB7C1", SqlDbType.NVarChar).Value = DCV.RUB7C1
            cmd.Parameters.Add("@RUB7C2", SqlDbType.NVarChar).Value = DCV.RUB7C2
            cmd.Parameters.Add("@RUB8P1", SqlDbType.NVarChar).Value = DCV.RUB8P1
            cmd.Parameters.Add("@RUB8A1", SqlDbType.NVarChar).Value = DCV.RUB8A1
            cmd.Parameters.Add("@RUB8A2", SqlDbType.NVarChar).Value = DCV.RUB8A2
            cmd.Parameters.Add("@RUB8B1", SqlDbType.NVarChar).Value = DCV.RUB8B1
            cmd.Parameters.Add("@RUB8B2", SqlDbType.NVarChar).Value = DCV.RUB8B2
            cmd.Parameters.Add("@RUB9P1", SqlDbType.NVarChar).Value = DCV.RUB9P1
            cmd.Parameters.Add("@RUB9A1", SqlDbType.NVarChar).Value = DCV.RUB9A1
            cmd.Parameters.Add("@RUB9A2", SqlDbType.NVarChar).Value = DCV.RUB9A2
            cmd.Parameters.Add("@RUB9B1", SqlDbType.NVarChar).Value = DCV.RUB9B1
            cmd.Parameters.Add("@RUB9B2", SqlDbType.NVarChar).Value = DCV.RUB9B2
            cmd.Parameters.Add("@RUB10P1", SqlDbType.NVarChar).Value = DCV.RUB10P1
            cmd.Parameters.Add("@RUB10P2", SqlDbType.NVarChar).Value = DCV.RUB10P2
            cmd.Parameters.Add("@RUB10P3", SqlDbType.NVarChar).Value = DCV.RUB10P3
            cmd.Parameters.Add("@RUB10P4", SqlDbType.NVarChar).Value = DCV.RUB10P4
            cmd.Transaction = tran
            cmd.ExecuteNonQuery()
            ' The returned number is only adopted when the document had none, so an existing
            ' document keeps its own number whatever the procedure returns.
            If DCV.BrojDokumenta = "" Then DCV.BrojDokumenta = cmd.Parameters("@BrojDokumenta").Value

            'Snimanje Sadirzaja DCV-a
            For Each DCVBIS As clsDCVBIS In DCV.DCVBIS
                ' Each item is given the header's number, which for a new document is the one just
                ' returned, so every item lands under the same document.
                DCVBIS.BrojDokumenta = DCV.BrojDokumenta
                cmdBIS.CommandType = CommandType.StoredProcedure
                cmdBIS.CommandText = "usp_SnimiDCVBIS"
                ' cmdBIS is reused for every item, so clearing first makes each call send only
                ' this item's values instead of piling up parameters from earlier items.
                cmdBIS.Parameters.Clear()
                cmdBIS.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = DCVBIS.BrojDokumenta
                cmdBIS.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = DCVBIS.RedniBroj
                cmdBIS.Parameters.Add("@RUBSB2", SqlDbType.NVarChar).Value = DCVBIS.RUBSB2
                cmdBIS.Parameters.Add("@RUBNP1", SqlDbType.Int).Value = DCVBIS.RUBNP1
                cmdBIS.Parameters.Add("@RUBNP2", SqlDbType.Int).Value = DCVBIS.RUBNP2
                cmdBIS.Parameters.Add("@RUBNP3", SqlDbType.Int).Value = DCVBIS.RUBNP3
                cmdBIS.Parameters.Add("@RUB11A1", SqlDbType.Money).Value = DCVBIS.RUB11A1
                cmdBIS.Parameters.Add("@RUB11A2", SqlDbType.Money).Value = DCVBIS.RUB11A2
                cmdBIS.Parameters.Add("@RUB11A3", SqlDbType.Money).Value = DCVBIS.RUB11A3
                cmdBIS.Parameters.Add("@RUB11B1", SqlDbType.Money).Value = DCVBIS.RUB11B1
                cmdBIS.Parameters.Add("@RUB11B2", SqlDbType.Money).Value = DCVBIS.RUB11B2
                cmdBIS.Parameters.Add("@RUB11B3", SqlDbType.Money).Value = DCVBIS.RUB11B3
                cmdBIS.Parameters.Add("@RUB11C1", SqlDbType.Money).Value = DCVBIS.RUB11C1
                cmdBIS.Parameters.Add("@RUB11C2", SqlDbType.Money).Value = DCVBIS.RUB11C2
                cmdBIS.Parameters.Add("@RUB11C3", SqlDbType.Money).Value = DCVBIS.RUB11C3
                cmdBIS.Parameters.Add("@RUB12P1", SqlDbType.Money).Value = DCVBIS.RUB12P1
                cmdBIS.Parameters.Add("@RUB12P2", SqlDbType.Money).Value = DCVBIS.RUB12P2
                cmdBIS.Parameters.Add("@RUB12P3", SqlDbType.Money).Value = DCVBIS.RUB12P3
                cmdBIS.Parameters.Add("@RUB13A1", SqlDbType.Money).Value = DCVBIS.RUB13A1
                cmdBIS.Parameters.Add("@RUB13A2", SqlDbType.Money).Value = DCVBIS.RUB13A2
                cmdBIS.Parameters.Add("@RUB13A3", SqlDbType.Money).Value = DCVBIS.RUB13A3
                cmdBIS.Parameters.Add("@RUB13B1", SqlDbType.Money).Value = DCVBIS.RUB13B1
                cmdBIS.Parameters.Add("@RUB13B2", SqlDbType.Money).Value = DCVBIS.RUB13B2
                cmdBIS.Parameters.Add("@RUB13B3", SqlDbType.Money).Value = DCVBIS.RUB13B3
                cmdBIS.Parameters.Add("@RUB13C1", SqlDbType.Money).Value = DCVBIS.RUB13C1
                cmdBIS.Parameters.Add("@RUB13C2", SqlDbType.Money).Value = DCVBIS.RUB13C2
                cmdBIS.Parameters.Add("@RUB13C3", SqlDbType.Money).Value = DCVBIS.RUB13C3
                cmdBIS.Parameters.Add("@RUB14A1", SqlDbType.Money).Value = DCVBIS.RUB14A1
                cmdBIS.Parameters.Add("@RUB14A2", SqlDbType.Money).Value = DCVBIS.RUB14A2
                cmdBIS.Parameters.Add("@RUB14A3", SqlDbType.Money).Value = DCVBIS.RUB14A3
                cmdBIS.Parameters.Add("@RUB14B1", SqlDbType.Money).Value = DCVBIS.RUB14B1
                cmdBIS.Parameters.Add("@RUB14B2", SqlDbType.Money).Value = DCVBIS.RUB14B2
                cmdBIS.Parameters.Add("@RUB14B3", SqlDbType.Money).Value = DCVBIS.RUB14B3
                cmdBIS.Parameters.Add("@RUB14C1", SqlDbType.Money).Value = DCVBIS.RUB14C1
                cmdBIS.Parameters.Add("@RUB14C2", SqlDbType.Money).Value = DCVBIS.RUB14C2
                cmdBIS.Parameters.Add("@RUB14C3", SqlDbType.Money).Value = DCVBIS.RUB14C3
                cmdBIS.Parameters.Add("@RUB14D1", SqlDbType.Money).Value = DCVBIS.RUB14D1
                cmdBIS.Parameters.Add("@RUB14D2", SqlDbType.Money).Value = DCVBIS.RUB14D2
                cmdBIS.Parameters.Add("@RUB14D3", SqlDbType.Money).Value = DCVBIS.RUB14D3
                cmdBIS.Parameters.Add("@RUB15P1", SqlDbType.Money).Value = DCVBIS.RUB15P1
                cmdBIS.Parameters.Add("@RUB15P2", SqlDbType.Money).Value = DCVBIS.RUB15P2
                cmdBIS.Parameters.Add("@RUB15P3", SqlDbType.Money).Value = DCVBIS.RUB15P3
                cmdBIS.Parameters.Add("@RUB16P1", SqlDbType.Money).Value = DCVBIS.RUB16P1
                cmdBIS.Parameters.Add("@RUB16P2", SqlDbType.Money).Value = DCVBIS.RUB16P2
                cmdBIS.Parameters.Add("@RUB16P3", SqlDbType.Money).Value = DCVBIS.RUB16P3
                cmdBIS.Parameters.Add("@RUB17P1", SqlDbType.NVarChar).Value = DCVBIS.RUB17P1
                cmdBIS.Parameters.Add("@RUB17A1", SqlDbType.Money).Value = DCVBIS.RUB17A1
                cmdBIS.Parameters.Add("@RUB17A2", SqlDbType.Money).Value = DCVBIS.RUB17A2
                cmdBIS.Parameters.Add("@RUB17A3", SqlDbType.Money).Value = DCVBIS.RUB17A3
                cmdBIS.Parameters.Add("@RUB17B1", SqlDbType.Money).Value = DCVBIS.RUB17B1
                cmdBIS.Parameters.Add("@RUB17B2", SqlDbType.Money).Value = DCVBIS.RUB17B2
                cmdBIS.Parameters.Add("@RUB17B3", SqlDbType.Money).Value = DCVBIS.RUB17B3
                cmdBIS.Parameters.Add("@RUB17C1", SqlDbType.Money).Value = DCVBIS.RUB17C1
                cmdBIS.Parameters.Add("@RUB17C2", SqlDbType.Money).Value = DCVBIS.RUB17C2
                cmdBIS.Parameters.Add("@RUB17C3", SqlDbType.Money).Value = DCVBIS.RUB17C3
                cmdBIS.Parameters.Add("@RUB18P1", SqlDbType.Money).Value = DCVBIS.RUB18P1
                cmdBIS.Parameters.Add("@RUB18P2", SqlDbType.Money).Value = DCVBIS.RUB18P2
                cmdBIS.Parameters.Add("@RUB18P3", SqlDbType.Money).Value = DCVBIS.RUB18P3
                cmdBIS.Parameters.Add("@RUB19P1", SqlDbType.Money).Value = DCVBIS.RUB19P1
                cmdBIS.Parameters.Add("@RUB19P2", SqlDbType.Money).Value = DCVBIS.RUB19P2
                cmdBIS.Parameters.Add("@RUB19P3", SqlDbType.Money).Value = DCVBIS.RUB19P3
                cmdBIS.Parameters.Add("@RUB20P1", SqlDbType.Money).Value = DCVBIS.RUB20P1
                cmdBIS.Parameters.Add("@RUB20P2", SqlDbType.Money).Value = DCVBIS.RUB20P2
                cmdBIS.Parameters.Add("@RUB20P3", SqlDbType.Money).Value = DCVBIS.RUB20P3
                cmdBIS.Parameters.Add("@RUB21N1", SqlDbType.NVarChar).Value = DCVBIS.RUB21N1
                cmdBIS.Parameters.Add("@RUB21P1", SqlDbType.Money).Value = DCVBIS.RUB21P1
                cmdBIS.Parameters.Add("@RUB21P2", SqlDbType.Money).Value = DCVBIS.RUB21P2
                cmdBIS.Parameters.Add("@RUB21P3", SqlDbType.Money).Value = DCVBIS.RUB21P3
                cmdBIS.Parameters.Add("@RUB22P1", SqlDbType.Money).Value = DCVBIS.RUB22P1
                cmdBIS.Parameters.Add("@RUB22P2", SqlDbType.Money).Value = DCVBIS.RUB22P2
                cmdBIS.Parameters.Add("@RUB22P3", SqlDbType.Money).Value = DCVBIS.RUB22P3
                cmdBIS.Parameters.Add("@RUB23P1", SqlDbType.Money).Value = DCVBIS.RUB23P1
                cmdBIS.Parameters.Add("@RUB23P2", SqlDbType.Money).Value = DCVBIS.RUB23P2
                cmdBIS.Parameters.Add("@RUB23P3", SqlDbType.Money).Value = DCVBIS.RUB23P3
                cmdBIS.Parameters.Add("@RUB24P1", SqlDbType.Money).Value = DCVBIS.RUB24P1
                cmdBIS.Parameters.Add("@RUB24P2", SqlDbType.Money).Value = DCVBIS.RUB24P2
                cmdBIS.Parameters.Add("@RUB24P3", SqlDbType.Money).Value = DCVBIS.RUB24P3
                cmdBIS.Parameters.Add("@RUBRedniBroj", SqlDbType.NVarChar).Value = DCVBIS.RUBRedniBroj
                cmdBIS.Parameters.Add("@RUBIznosValuta", SqlDbType.NVarChar).Value = DCVBIS.RUBIznosValuta
                cmdBIS.Parameters.Add("@RUBKursValuta", SqlDbType.NVarChar).Value = DCVBIS.RUBKursValuta
                cmdBIS.Connection = cn
                cmdBIS.Transaction = tran
                cmdBIS.ExecuteNonQuery()
            Next
            ' Commit is reached only after the delete, the header and every item have succeeded;
            ' an exception at any earlier step skips straight to the rollback.
            tran.Commit()
        Catch ex As Exception
            ' tran is still Nothing if opening the connection or starting the transaction failed.
            ' Rolling back also undoes the delete of surplus lines.
            If tran IsNot Nothing Then tran.Rollback()
            Throw New Exception(ex.Message)
        Finally
            ' Runs after Commit or after Rollback alike, so the commands and the connection are
            ' released whichever way the save ended.
            cmd.Dispose()
            cmdBIS.Dispose()
            cn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Looks up the DCV made for a given declaration by matching BrojDeklaracije against the
    ''' BrojOriginalDokumenta column, and returns that DCV's own BrojDokumenta.
    ''' </summary>
    Public Function UcitajBrojDCVZaDeklaraciju(BrojDeklaracije As String) As String
        Dim cn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim BrojDokumenta As String = ""
        cmd.Connection = cn
        Try
            ' The parameter is named @BrojDokumenta but carries the declaration number. There is
            ' no ORDER BY, so if several DCV rows share one original number, the server decides
            ' whose number comes back.
            cmd.CommandText = "SELECT BrojDokumenta FROM DCV WHERE BrojOriginalDokumenta = @BrojDokumenta"
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDeklaracije
            ' Unlike Fill, ExecuteScalar needs a connection that is already open, so it is opened
            ' here explicitly.
            cn.Open()
            ' ExecuteScalar returns the first column of the first row; when no row matches it
            ' returns Nothing, so the caller gets Nothing rather than the empty string set above.
            BrojDokumenta = cmd.ExecuteScalar
            Return BrojDokumenta
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            ' Closes the connection whether the lookup succeeded or threw.
            cn.Close()
        End Try
    End Function

End Class
