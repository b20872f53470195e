' Reads and saves CMR documents in the application database reached through ConnString, and finds
' the CMR that belongs to a declaration. Loading fills the CMR table of a DSCMR typed dataset.
' Saving passes every field of a clsCMR to the usp_SnimiCMR stored procedure inside a local
' transaction, and the lookup returns only the document number. Each method creates its own
' connection and closes it before returning, so no connection or state is shared between calls.
' Failures are rethrown as a plain Exception carrying the original message.
Imports System.Data.SqlClient
Imports Logistic.General
Imports Logistic.Documents
Public Class clsCMRData
    ''' <summary>
    ''' Returns a new DSCMR whose CMR table holds the rows with the given document number. When
    ''' nothing matches, the table is empty and the dataset is still returned, not Nothing. The
    ''' connection is never opened here because SqlDataAdapter.Fill opens a closed connection itself
    ''' and closes it again when done.
    ''' </summary>
    Public Function UcitajCMR(ByVal BrojDokumenta As String) As DSCMR
        Dim Konekcija As New SqlConnection(ConnString)
        Dim Komanda As New SqlCommand
        Dim Adapter As New SqlDataAdapter
        Dim Ds As New DSCMR

        Komanda.Connection = Konekcija

        Try
            Komanda.CommandText = "SELECT * FROM CMR WHERE BrojDokumenta = @BrojDokumenta"

            Komanda.Parameters.Clear()
            ' The number is sent as a parameter rather than joined into the text, so quotes in it
            ' cannot change the SELECT.
            Komanda.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDokumenta

            Adapter.SelectCommand = Komanda
            Adapter.Fill(Ds.CMR)

            Return Ds

        Catch ex As Exception
            ' Only the message and inner exception carry over; the caller sees a generic Exception
            ' instead of the original exception type.
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            ' Runs on success and failure alike; Close and Dispose still work on a connection that
            ' Fill has already closed.
            Konekcija.Close()
            Konekcija.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Inserts or updates one CMR through usp_SnimiCMR, then writes the document number and row
    ''' version returned by the procedure back into objCMR. An empty BrojDokumenta marks a new
    ''' document, which receives the number the procedure assigns after the commit. A non-empty
    ''' number is left as it was. objCMR is changed only after a successful commit, so on failure it
    ''' keeps its old number and Izmena.
    ''' </summary>
    Public Sub SnimiCMR(ByVal objCMR As clsCMR)
        Dim con As New SqlConnection(ConnString)
        Dim Komanda As New SqlCommand
        ' Declared without a value so the Catch block can tell whether BeginTransaction was
        ' reached before the failure.
        Dim Transakcija As SqlTransaction

        Komanda.CommandType = CommandType.StoredProcedure
        Komanda.CommandText = "usp_SnimiCMR"

        Try

            con.Open()
            Komanda.Connection = con
            ' BeginTransaction needs an open connection, hence the Open above it.
            Transakcija = con.BeginTransaction

            Komanda.Parameters.Clear()

            ' InputOutput lets the procedure return the number it assigns. With the size fixed at
            ' 14, a returned value longer than 14 characters is cut to that size.
            Dim BrojDokumenta As SqlParameter = Komanda.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar, 14)
            BrojDokumenta.Direction = ParameterDirection.InputOutput
            BrojDokumenta.Value = objCMR.BrojDokumenta

            Komanda.Parameters.Add("@BrojOriginalDokumenta", SqlDbType.NVarChar).Value = objCMR.BrojOriginalDokumenta
            Komanda.Parameters.Add("@OrgJedID", SqlDbType.NVarChar).Value = objCMR.OrgJedID
            Komanda.Parameters.Add("@KorisnikID", SqlDbType.NVarChar).Value = objCMR.KorisnikID
            Komanda.Parameters.Add("@Pozicija", SqlDbType.NVarChar).Value = objCMR.Pozicija
            Komanda.Parameters.Add("@Opis", SqlDbType.NVarChar).Value = objCMR.Opis
            Komanda.Parameters.Add("@VrstaDokumentaID", SqlDbType.Int).Value = objCMR.VrstaDokumentaID
            Komanda.Parameters.Add("@TipDokumenta", SqlDbType.Int).Value = objCMR.TipDokumenta
            ' @Datum comes from the document, while @Datum2 is always the client clock at the
            ' moment of saving, whatever objCMR holds.
            Komanda.Parameters.Add("@Datum", SqlDbType.DateTime).Value = objCMR.Datum
            Komanda.Parameters.Add("@Datum2", SqlDbType.DateTime).Value = DateTime.Now
            Komanda.Parameters.Add("@Postupak", SqlDbType.Int).Value = objCMR.Postupak
            Komanda.Parameters.Add("@Napomena", SqlDbType.NVarChar).Value = objCMR.Napomena

            ' The timestamp travels both ways: the row version the caller last read goes in, and
            ' the value left in the parameter after execution is copied back to objCMR.Izmena
            ' below, so the next save sends the current version.
            Dim Izmena As New SqlParameter("@Izmena", SqlDbType.Timestamp)
            Izmena.Direction = ParameterDirection.InputOutput
            Izmena.Value = objCMR.Izmena
            Komanda.Parameters.Add(Izmena)

            ' Each RUB parameter maps onto the identically named property of objCMR. Stored
            ' procedure parameters are bound by name, so a new field needs a property, a parameter
            ' here and a procedure argument with the same name.
            Komanda.Parameters.Add("@RUB1P1", SqlDbType.NVarChar).Value = objCMR.RUB1P1
            Komanda.Parameters.Add("@RUB1P2", SqlDbType.NVarChar).Value = objCMR.RUB1P2
            Komanda.Parameters.Add("@RUB1P3", SqlDbType.NVarChar).Value = objCMR.RUB1P3
            Komanda.Parameters.Add("@RUB1P4", SqlDbType.NVarChar).Value = objCMR.RUB1P4
            Komanda.Parameters.Add("@RUB1P5", SqlDbType.NVarChar).Value = objCMR.RUB1P5
            Komanda.Parameters.Add("@RUB1P6", SqlDbType.NVarChar).Value = objCMR.RUB1P6
            Komanda.Parameters.Add("@RUB1P7", SqlDbType.NVarChar).Value = objCMR.RUB1P7
            Komanda.Parameters.Add("@RUB2P1", SqlDbType.NVarChar).Value = objCMR.RUB2P1
            Komanda.Parameters.Add("@RUB2P2", SqlDbType.NVarChar).Value = objCMR.RUB2P2
            Komanda.Parameters.Add("@RUB2P3", SqlDbType.NVarChar).Value = objCMR.RUB2P3
            Komanda.Parameters.Add("@RUB2P4", SqlDbType.NVarChar).Value = objCMR.RUB2P4
            Komanda.Parameters.Add("@RUB2P5", SqlDbType.NVarChar).Value = objCMR.RUB2P5
            Komanda.Parameters.Add("@RUB3P1", SqlDbType.NVarChar).Value = objCMR.RUB3P1
            Komanda.Parameters.Add("@RUB3P2", SqlDbType.NVarChar).Value = objCMR.RUB3P2
            Komanda.Parameters.Add("@RUB3P3", SqlDbType.NVarChar).Value = objCMR.RUB3P3
            Komanda.Parameters.Add("@RUB3P4", SqlDbType.NVarChar).Value = objCMR.RUB3P4
            Komanda.Parameters.Add("@RUB3P5", SqlDbType.NVarChar).Value = objCMR.RUB3P5
            Komanda.Parameters.Add("@RUB4P1", SqlDbType.NVarChar).Value = objCMR.RUB4P1
            Komanda.Parameters.Add("@RUB4P2", SqlDbType.NVarChar).Value = objCMR.RUB4P2
            Komanda.Parameters.Add("@RUB5P1", SqlDbType.NVarChar).Value = objCMR.RUB5P1
            Komanda.Parameters.Add("@RUB6P1", SqlDbType.NVarChar).Value = objCMR.RUB6P1
            Komanda.Parameters.Add("@RUB7P1", SqlDbType.NVarChar).Value = objCMR.RUB7P1
            Komanda.Parameters.Add("@RUB8P1", SqlDbType.NVarChar).Value = objCMR.RUB8P1
            Komanda.Parameters.Add("@RUB9P1", SqlDbType.NVarChar).Value = objCMR.RUB9P1
            Komanda.Parameters.Add("@RUB10P1", SqlDbType.NVarChar).Value = objCMR.RUB10P1
            Komanda.Parameters.Add("@RUB11P1", SqlDbType.NVarChar).Value = objCMR.RUB11P1
            Komanda.Parameters.Add("@RUB12P1", SqlDbType.NVarChar).Value = objCMR.RUB12P1
            Komanda.Parameters.Add("@RUBRAZP1", SqlDbType.NVarChar).Value = objCMR.RUBRAZP1
            Komanda.Parameters.Add("@RUBRAZP2", SqlDbType.NVarChar).Value = objCMR.RUBRAZP2
            Komanda.Parameters.Add("@RUBBRP1", SqlDbType.NVarChar).Value = objCMR.RUBBRP1
            Komanda.Parameters.Add("@RUBBRP2", SqlDbType.NVarChar).Value = objCMR.RUBBRP2
            Komanda.Parameters.Add("@RUBSLP1", SqlDbType.NVarChar).Value = objCMR.RUBSLP1
            Komanda.Parameters.Add("@RUBSLP2", SqlDbType.NVarChar).Value = objCMR.RUBSLP2
            Komanda.Parameters.Add("@RUBADRP1", SqlDbType.NVarChar).Value = objCMR.RUBADRP1
            Komanda.Parameters.Add("@RUBADRP2", SqlDbType.NVarChar).Value = objCMR.RUBADRP2
            Komanda.Parameters.Add("@RUB13P1", SqlDbType.NVarChar).Value = objCMR.RUB13P1
            Komanda.Parameters.Add("@RUB14P1", SqlDbType.NVarChar).Value = objCMR.RUB14P1
            Komanda.Parameters.Add("@RUB14P2", SqlDbType.NVarChar).Value = objCMR.RUB14P2
            Komanda.Parameters.Add("@RUB15P1", SqlDbType.NVarChar).Value = objCMR.RUB15P1
            Komanda.Parameters.Add("@RUB15P2", SqlDbType.NVarChar).Value = objCMR.RUB15P2
            Komanda.Parameters.Add("@RUB16P1", SqlDbType.NVarChar).Value = objCMR.RUB16P1
            Komanda.Parameters.Add("@RUB16P2", SqlDbType.NVarChar).Value = objCMR.RUB16P2
            Komanda.Parameters.Add("@RUB16P3", SqlDbType.NVarChar).Value = objCMR.RUB16P3
            Komanda.Parameters.Add("@RUB16P4", SqlDbType.NVarChar).Value = objCMR.RUB16P4
            Komanda.Parameters.Add("@RUB16P5", SqlDbType.NVarChar).Value = objCMR.RUB16P5
            Komanda.Parameters.Add("@RUB17P1", SqlDbType.NVarChar).Value = objCMR.RUB17P1
            Komanda.Parameters.Add("@RUB17P2", SqlDbType.NVarChar).Value = objCMR.RUB17P2
            Komanda.Parameters.Add("@RUB17P3", SqlDbType.NVarChar).Value = objCMR.RUB17P3
            Komanda.Parameters.Add("@RUB17P4", SqlDbType.NVarChar).Value = objCMR.RUB17P4
            Komanda.Parameters.Add("@RUB17P5", SqlDbType.NVarChar).Value = objCMR.RUB17P5
            Komanda.Parameters.Add("@RUB18P1", SqlDbType.NVarChar).Value = objCMR.RUB18P1
            Komanda.Parameters.Add("@RUB18P2", SqlDbType.NVarChar).Value = objCMR.RUB18P2
            Komanda.Parameters.Add("@RUB18P3", SqlDbType.NVarChar).Value = objCMR.RUB18P3
            Komanda.Parameters.Add("@RUB19P1", SqlDbType.NVarChar).Value = objCMR.RUB19P1
            Komanda.Parameters.Add("@RUB20P1", SqlDbType.NVarChar).Value = objCMR.RUB20P1
            Komanda.Parameters.Add("@RUB20P2", SqlDbType.NVarChar).Value = objCMR.RUB20P2
            Komanda.Parameters.Add("@RUB20P3", SqlDbType.NVarChar).Value = objCMR.RUB20P3
            Komanda.Parameters.Add("@RUB20P4", SqlDbType.NVarChar).Value = objCMR.RUB20P4
            Komanda.Parameters.Add("@RUB20P5", SqlDbType.NVarChar).Value = objCMR.RUB20P5
            Komanda.Parameters.Add("@RUB20P6", SqlDbType.NVarChar).Value = objCMR.RUB20P6
            Komanda.Parameters.Add("@RUB20P7", SqlDbType.NVarChar).Value = objCMR.RUB20P7
            Komanda.Parameters.Add("@RUB20P8", SqlDbType.NVarChar).Value = objCMR.RUB20P8
            Komanda.Parameters.Add("@RUB20P9", SqlDbType.NVarChar).Value = objCMR.RUB20P9
            Komanda.Parameters.Add("@RUB20P10", SqlDbType.NVarChar).Value = objCMR.RUB20P10
            Komanda.Parameters.Add("@RUB20P11", SqlDbType.NVarChar).Value = objCMR.RUB20P11
            Komanda.Parameters.Add("@RUB20P12", SqlDbType.NVarChar).Value = objCMR.RUB20P12
            Komanda.Parameters.Add("@RUB20P13", SqlDbType.NVarChar).Value = objCMR.RUB20P13
            Komanda.Parameters.Add("@RUB20P14", SqlDbType.NVarChar).Value = objCMR.RUB20P14
            Komanda.Parameters.Add("@RUB20P15", SqlDbType.NVarChar).Value = objCMR.RUB20P15
            Komanda.Parameters.Add("@RUB20P16", SqlDbType.NVarChar).Value = objCMR.RUB20P16
            Komanda.Parameters.Add("@RUB20P17", SqlDbType.NVarChar).Value = objCMR.RUB20P17
            Komanda.Parameters.Add("@RUB20P18", SqlDbType.NVarChar).Value = objCMR.RUB20P18
            Komanda.Parameters.Add("@RUB20P19", SqlDbType.NVarChar).Value = objCMR.RUB20P19
            Komanda.Parameters.Add("@RUB20P20", SqlDbType.NVarChar).Value = objCMR.RUB20P20
            Komanda.Parameters.Add("@RUB20P21", SqlDbType.NVarChar).Value = objCMR.RUB20P21
            Komanda.Parameters.Add("@RUB20P22", SqlDbType.NVarChar).Value = objCMR.RUB20P22
            Komanda.Parameters.Add("@RUB20P23", SqlDbType.NVarChar).Value = objCMR.RUB20P23
            Komanda.Parameters.Add("@RUB20P24", SqlDbType.NVarChar).Value = objCMR.RUB20P24
            Komanda.Parameters.Add("@RUB21P1", SqlDbType.NVarChar).Value = objCMR.RUB21P1
            Komanda.Parameters.Add("@RUB21P2", SqlDbType.NVarChar).Value = objCMR.RUB21P2
            Komanda.Parameters.Add("@RUB22P1", SqlDbType.NVarChar).Value = objCMR.RUB22P1
            Komanda.Parameters.Add("@RUB23P1", SqlDbType.NVarChar).Value = objCMR.RUB23P1
            Komanda.Parameters.Add("@RUB24P1", SqlDbType.NVarChar).Value = objCMR.RUB24P1
            Komanda.Parameters.Add("@RUB24P2", SqlDbType.NVarChar).Value = objCMR.RUB24P2
            Komanda.Parameters.Add("@RUB24P3", SqlDbType.NVarChar).Value = objCMR.RUB24P3
            Komanda.Parameters.Add("@RUBCMRP1", SqlDbType.NVarChar).Value = objCMR.RUBCMRP1

            ' SqlClient refuses to run a command on a connection with a pending local transaction
            ' unless the command is enlisted in it, so this assignment must come before
            ' ExecuteNonQuery.
            Komanda.Transaction = Transakcija
            Komanda.ExecuteNonQuery()
            Transakcija.Commit()

            ' Output parameter values exist only after execution. The number is copied only for a
            ' new document, so an existing number is never overwritten.
            If objCMR.BrojDokumenta = "" Then objCMR.BrojDokumenta = Komanda.Parameters("@BrojDokumenta").Value

            objCMR.Izmena = Izmena.Value

        Catch ex As Exception
            ' Transakcija is Nothing when Open or BeginTransaction failed, and then there is
            ' nothing to roll back.
            If Transakcija IsNot Nothing Then Transakcija.Rollback()
            Throw New Exception(ex.Message)
        Finally
            ' Runs after the rollback in Catch, so the transaction is settled before the
            ' connection closes.
            Komanda.Dispose()
            con.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Finds the CMR created for a declaration by matching the declaration number against
    ''' BrojOriginalDokumenta, and returns that CMR's own BrojDokumenta. ExecuteScalar yields the
    ''' first column of the first row, so several matches give back only one number. No match gives
    ''' Nothing, which is returned rather than an empty string.
    ''' </summary>
    Public Function UcitajBrojCMRZaDeklaraciju(ByVal BrojDeklaracije As String) As String
        Dim Konekcija As New SqlConnection(ConnString)
        Dim Komanda As New SqlCommand
        Dim BrojDokumenta As String = ""

        Komanda.Connection = Konekcija

        Try

            ' The parameter is named @BrojDokumenta but carries the declaration number and is
            ' compared with BrojOriginalDokumenta.
            Komanda.CommandText = "SELECT BrojDokumenta FROM CMR WHERE BrojOriginalDokumenta = @BrojDokumenta"

            Komanda.Parameters.Clear()
            Komanda.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDeklaracije
            ' Unlike Fill, ExecuteScalar needs the connection opened explicitly.
            Konekcija.Open()

            BrojDokumenta = Komanda.ExecuteScalar

            Return BrojDokumenta

        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            Konekcija.Close()
        End Try
    End Function
End Class
