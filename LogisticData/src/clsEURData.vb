' Loads and saves EUR documents, each made of one header row in EUR and numbered detail rows in
' EURBIS linked by BrojDokumenta. UcitajEUR fills both tables of a DSEUR for one document number.
' SnimiEUR saves the header through usp_SnimiEUR and reads back the document number and the Izmena
' timestamp. It then removes surplus detail rows and saves each detail through usp_SnimiEURBIS.
' All of this happens in one transaction, so the header must be saved before the details, which
' need its number. UcitajBrojEURZaDeklaraciju finds an EUR number from the original document
' number.
Imports System
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports Logistic.General
Imports Logistic.Documents

Public Class clsEURData

    Public Function UcitajEUR(ByVal BrojDokumenta As System.String) As DSEUR
        Dim Conn As New SqlConnection(GeneralFunctions.ConnString)
        Dim Comm As New SqlCommand
        Dim DA As New SqlDataAdapter
        Dim DS As New DSEUR

        Comm.Connection = Conn
        Try
            Comm.CommandText = "SELECT * FROM EUR WHERE BrojDokumenta = @BrojDokumenta"
            Comm.Parameters.Clear()
            Comm.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDokumenta
            DA.SelectCommand = Comm
            DA.Fill(DS.EUR)

            Comm.CommandText = "SELECT * FROM EURBIS WHERE BrojDokumenta = @BrojDokumenta"
            DA.SelectCommand = Comm
            DA.Fill(DS.EURBIS)

            Return DS
        Catch Ex As Exception
            ' The new exception keeps the original message and the original's InnerException, not
            ' the caught exception itself.
            Throw New Exception(Ex.Message, Ex.InnerException)
        Finally
            ' The Return value is already evaluated when Finally runs, so closing here does not
            ' affect the dataset returned.
            Conn.Close()
            Conn.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Expects objEUR.EURBIS to hold the detail items, numbered by RedniBroj from 1 up to the list
    ''' count. This matters because the delete below trims rows by count.
    ''' </summary>
    Public Sub SnimiEUR(ByVal objEUR As clsEUR)
        Dim Conn As New SqlConnection(GeneralFunctions.ConnString)
        Dim Comm As New SqlCommand
        Dim Param As SqlParameter
        Dim Transakcija As SqlTransaction
        Dim paramIzmena As SqlParameter

        Comm.CommandType = CommandType.StoredProcedure
        Comm.CommandText = "usp_SnimiEUR"

        Try
            Conn.Open()
            Comm.Connection = Conn
            Transakcija = Conn.BeginTransaction

            Comm.Parameters.Clear()
            ' Size 14 and InputOutput let the procedure hand back a document number. For a new
            ' document, that number is read at the check on the empty BrojDokumenta after
            ' execution.
            Param = Comm.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar, 14)
            Param.Direction = ParameterDirection.InputOutput
            Param.Value = objEUR.BrojDokumenta
            Comm.Parameters.Add("@BrojOriginalDokumenta", SqlDbType.NVarChar).Value = objEUR.BrojOriginalDokumenta
            Comm.Parameters.Add("@OrgJedID", SqlDbType.NVarChar).Value = objEUR.OrgJedID
            Comm.Parameters.Add("@KorisnikID", SqlDbType.NVarChar).Value = objEUR.KorisnikID
            Comm.Parameters.Add("@Pozicija", SqlDbType.NVarChar).Value = objEUR.Pozicija
            Comm.Parameters.Add("@Opis", SqlDbType.NVarChar).Value = objEUR.Opis
            Comm.Parameters.Add("@VrstaDokumentaID", SqlDbType.Int).Value = objEUR.VrstaDokumentaID
            Comm.Parameters.Add("@TipDokumenta", SqlDbType.Int).Value = objEUR.TipDokumenta
            Comm.Parameters.Add("@Datum", SqlDbType.DateTime).Value = objEUR.Datum
            ' Datum2 comes from the local clock at save time, not from the object.
            Comm.Parameters.Add("@Datum2", SqlDbType.DateTime).Value = Date.Now
            Comm.Parameters.Add("@Postupak", SqlDbType.Int).Value = objEUR.Postupak
            Comm.Parameters.Add("@Napomena", SqlDbType.NVarChar).Value = objEUR.Napomena
            ' Sends the object's current timestamp in and receives the procedure's value out. The
            ' object's Izmena is replaced after execution, so the next save sends the newer value.
            paramIzmena = New SqlParameter("@Izmena", SqlDbType.Timestamp)
            paramIzmena.Direction = ParameterDirection.InputOutput
            paramIzmena.Value = objEUR.Izmena
            Comm.Parameters.Add(paramIzmena)

            Comm.Parameters.Add("@RUB1P1", SqlDbType.NVarChar).Value = objEUR.RUB1P1
            Comm.Parameters.Add("@RUB1P2", SqlDbType.NVarChar).Value = objEUR.RUB1P2
            Comm.Parameters.Add("@RUB1P3", SqlDbType.NVarChar).Value = objEUR.RUB1P3
            Comm.Parameters.Add("@RUB1P4", SqlDbType.NVarChar).Value = objEUR.RUB1P4
            Comm.Parameters.Add("@RUB2P1", SqlDbType.NVarChar).Value = objEUR.RUB2P1
            Comm.Parameters.Add("@RUB2P2", SqlDbType.NVarChar).Value = objEUR.RUB2P2
            Comm.Parameters.Add("@RUB2P3", SqlDbType.NVarChar).Value = objEUR.RUB2P3
            Comm.Parameters.Add("@RUB2P4", SqlDbType.NVarChar).Value = objEUR.RUB2P4
            Comm.Parameters.Add("@RUB2P5", SqlDbType.NVarChar).Value = objEUR.RUB2P5
            Comm.Parameters.Add("@RUB3P1", SqlDbType.NVarChar).Value = objEUR.RUB3P1
            Comm.Parameters.Add("@RUB3P2", SqlDbType.NVarChar).Value = objEUR.RUB3P2
            Comm.Parameters.Add("@RUB4P1", SqlDbType.NVarChar).Value = objEUR.RUB4P1
            Comm.Parameters.Add("@RUB5P1", SqlDbType.NVarChar).Value = objEUR.RUB5P1
            Comm.Parameters.Add("@RUB6P1", SqlDbType.NVarChar).Value = objEUR.RUB6P1
            Comm.Parameters.Add("@RUB6P2", SqlDbType.NVarChar).Value = objEUR.RUB6P2
            Comm.Parameters.Add("@RUB6P3", SqlDbType.NVarChar).Value = objEUR.RUB6P3
            Comm.Parameters.Add("@RUB6P4", SqlDbType.NVarChar).Value = objEUR.RUB6P4
            Comm.Parameters.Add("@RUB6P5", SqlDbType.NVarChar).Value = objEUR.RUB6P5
            Comm.Parameters.Add("@RUB6P6", SqlDbType.NVarChar).Value = objEUR.RUB6P6
            Comm.Parameters.Add("@RUB7P1", SqlDbType.NVarChar).Value = objEUR.RUB7P1
            Comm.Parameters.Add("@RUB7P2", SqlDbType.NVarChar).Value = objEUR.RUB7P2
            Comm.Parameters.Add("@RUB7P3", SqlDbType.NVarChar).Value = objEUR.RUB7P3
            Comm.Parameters.Add("@RUB7P4", SqlDbType.NVarChar).Value = objEUR.RUB7P4
            Comm.Parameters.Add("@RUB7P5", SqlDbType.NVarChar).Value = objEUR.RUB7P5
            Comm.Parameters.Add("@RUB7P6", SqlDbType.NVarChar).Value = objEUR.RUB7P6
            Comm.Parameters.Add("@RUB8P1", SqlDbType.NVarChar).Value = objEUR.RUB8P1
            Comm.Parameters.Add("@RUB9P1", SqlDbType.NVarChar).Value = objEUR.RUB9P1
            Comm.Parameters.Add("@RUB10P1", SqlDbType.NVarChar).Value = objEUR.RUB10P1
            Comm.Parameters.Add("@RUB11P1", SqlDbType.NVarChar).Value = objEUR.RUB11P1
            Comm.Parameters.Add("@RUB11P2", SqlDbType.NVarChar).Value = objEUR.RUB11P2
            Comm.Parameters.Add("@RUB11P3", SqlDbType.NVarChar).Value = objEUR.RUB11P3
            Comm.Parameters.Add("@RUB11P4", SqlDbType.NVarChar).Value = objEUR.RUB11P4
            Comm.Parameters.Add("@RUB11P5", SqlDbType.NVarChar).Value = objEUR.RUB11P5
            Comm.Parameters.Add("@RUB11P6", SqlDbType.NVarChar).Value = objEUR.RUB11P6
            Comm.Parameters.Add("@RUB11P7", SqlDbType.NVarChar).Value = objEUR.RUB11P7
            Comm.Parameters.Add("@RUB12P1", SqlDbType.NVarChar).Value = objEUR.RUB12P1
            Comm.Parameters.Add("@RUB12P2", SqlDbType.NVarChar).Value = objEUR.RUB12P2
            Comm.Parameters.Add("@RUB12P3", SqlDbType.NVarChar).Value = objEUR.RUB12P3
            Comm.Parameters.Add("@RUB12P4", SqlDbType.NVarChar).Value = objEUR.RUB12P4

            Comm.Transaction = Transakcija
            Comm.ExecuteNonQuery()

            ' Only an empty number is replaced by the procedure's output. For example, "" becomes
            ' the returned number, while a non-empty number is kept as passed.
            If objEUR.BrojDokumenta = "" Then objEUR.BrojDokumenta = CStr(Comm.Parameters("@BrojDokumenta").Value)
            objEUR.Izmena = CType(paramIzmena.Value, Byte())

            ' The delete is plain SQL. CommandType switches back to StoredProcedure inside the
            ' loop for every detail.
            Comm.CommandType = CommandType.Text
            ' Removes stored details numbered above the current list size. For example, with 5
            ' stored rows and 3 items, rows 4 and 5 are deleted and rows 1 to 3 remain for the
            ' procedure.
            Comm.CommandText = "DELETE EURBIS WHERE BrojDokumenta=@BrojDokumenta AND RedniBroj>@RedniBroj"
            Comm.Parameters.Clear()
            Comm.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = objEUR.BrojDokumenta
            ' With an empty list, Count is 0, so every detail row of the document has RedniBroj >
            ' 0 and is deleted.
            Comm.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = objEUR.EURBIS.Count
            Comm.ExecuteNonQuery()

            ' Copying the header number onto each item lets details of a new document carry the
            ' number generated just above.
            For Each objEURBIS As clsEURBIS In objEUR.EURBIS
                objEURBIS.BrojDokumenta = objEUR.BrojDokumenta

                Comm.CommandType = CommandType.StoredProcedure
                Comm.CommandText = "usp_SnimiEURBIS"
                Comm.Parameters.Clear()

                Comm.Parameters.Add("@BrojDokumenta", SqlDbType.NVarChar).Value = objEURBIS.BrojDokumenta
                Comm.Parameters.Add("@RedniBroj", SqlDbType.NVarChar).Value = objEURBIS.RedniBroj

                Comm.Parameters.Add("@RUB1P1", SqlDbType.NVarChar).Value = objEURBIS.RUB1P1
                Comm.Parameters.Add("@RUB1P2", SqlDbType.NVarChar).Value = objEURBIS.RUB1P2
                Comm.Parameters.Add("@RUB1P3", SqlDbType.NVarChar).Value = objEURBIS.RUB1P3
                Comm.Parameters.Add("@RUB1P4", SqlDbType.NVarChar).Value = objEURBIS.RUB1P4
                Comm.Parameters.Add("@RUB1P5", SqlDbType.NVarChar).Value = objEURBIS.RUB1P5
                Comm.Parameters.Add("@RUB2P1", SqlDbType.NVarChar).Value = objEURBIS.RUB2P1
                Comm.Parameters.Add("@RUB2P2", SqlDbType.NVarChar).Value = objEURBIS.RUB2P2
                Comm.Parameters.Add("@RUB2P3", SqlDbType.NVarChar).Value = objEURBIS.RUB2P3
                Comm.Parameters.Add("@RUB2P4", SqlDbType.NVarChar).Value = objEURBIS.RUB2P4
                Comm.Parameters.Add("@RUB2P5", SqlDbType.NVarChar).Value = objEURBIS.RUB2P5
                Comm.Parameters.Add("@RUB2P6", SqlDbType.NVarChar).Value = objEURBIS.RUB2P6
                Comm.Parameters.Add("@RUBSIG1", SqlDbType.NVarChar).Value = objEURBIS.RUBSIG1
                Comm.Parameters.Add("@RUBSIG2", SqlDbType.NVarChar).Value = objEURBIS.RUBSIG2
                ' Comm still carries the transaction set before the header call, so each detail
                ' save joins the same transaction.
                Comm.ExecuteNonQuery()
            Next

            ' Commits only after the header, the delete and every detail succeed. A failure
            ' anywhere rolls back all of them, including the header.
            Transakcija.Commit()
        Catch Ex As Exception
            If Transakcija IsNot Nothing Then Transakcija.Rollback()
            Throw New Exception(Ex.Message)
        Finally
            Comm.Dispose()
            Conn.Close()
        End Try


    End Sub

    ''' <summary>
    ''' Returns the EUR document number whose BrojOriginalDokumenta equals the given declaration
    ''' number.
    ''' </summary>
    Public Function UcitajBrojEURZaDeklaraciju(ByVal BrojDeklaracije As System.String) As System.String

        Dim Conn As New SqlConnection(GeneralFunctions.ConnString)
        Dim Comm As New SqlCommand
        Dim BrojEUR As String = ""

        Comm.Connection = Conn
        Try
            Comm.CommandText = "SELECT BrojDokumenta FROM EUR WHERE BrojOriginalDokumenta = @BrojDokumenta"
            Comm.Parameters.Clear()
            Comm.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDeklaracije

            ' Unlike Fill, ExecuteScalar needs an open connection, so the connection is opened
            ' explicitly here.
            Conn.Open()
            ' ExecuteScalar reads only the first column of the first row. If several EUR rows
            ' share the original number, only one of them is returned.
            BrojEUR = CStr(Comm.ExecuteScalar)

            Return BrojEUR
        Catch Ex As Exception
            Throw New Exception(Ex.Message, Ex.InnerException)
        Finally
            Conn.Close()
        End Try
    End Function

End Class
