' Reads customs documents and their declaration data from SQL Server into typed DataSets, and
' keeps exchange state for each document in the CGTDoc table, keyed by document number. Each
' method builds its own connection from GeneralFunctions.ConnString, so calls share no in-memory
' state and need no fixed order. The CGTDoc TStatus column ties the methods together: GetCustDocs
' filters on it, SaveCustDocStatus and SetTStatusForCGTDoc set it to 2, CancelCustDoc sets it to 0
' or 1, ConfirmCustDoc sets it to 0, and GetCDForStatusUpdate returns the rows at 1. Every failure
' is rethrown as a plain Exception built from the original message.
Imports System.Data.SqlClient
Imports Logistic.General

Public Class clsCDExchangeData
    Public Function GetCustDocs() As DSDokumentacija
        Dim cnLogistic As New SqlConnection(GeneralFunctions.ConnString)
        Dim cmCommand As New SqlCommand
        Dim daAdapter As New SqlDataAdapter
        Dim docsEPD As New DSDokumentacija
        Try
            cmCommand.Connection = cnLogistic
            ' AND binds before OR, so a row passes when it has type 1 and kind 1 or 2, and then
            ' either it has EPDStatus 3 or 13, no CGTDoc row with TStatus 1 or 2, and a date after
            ' the cutoff, or it has a CGTDoc row with TStatus 0, whatever its date or EPD status.
            cmCommand.CommandText = "SELECT * FROM vDokumentacija WHERE(TipDokumenta = 1) AND (VrstaDokumentaID IN (1,2)) AND (((EPDStatus = 3 OR EPDStatus = 13) AND BrojDokumenta NOT IN(SELECT DocNo FROM CGTDoc WHERE TStatus IN (1,2))) AND Datum > @Datum OR (BrojDokumenta IN(SELECT DocNo FROM CGTDoc WHERE TStatus = 0)))"
            cmCommand.Parameters.Clear()
            ' The cutoff is midnight fifteen days before today, and Datum must be strictly later.
            ' A document from fourteen days ago passes, and one from sixteen days ago is dropped
            ' unless its CGTDoc row is at TStatus 0.
            cmCommand.Parameters.Add("@Datum", SqlDbType.DateTime).Value = Date.Today.AddDays(-15)
            daAdapter.SelectCommand = cmCommand
            ' Fill opens the closed connection itself and closes it again, so this method has no
            ' explicit Open or Close.
            daAdapter.Fill(docsEPD.vDokumentacija)
            Return docsEPD

        Catch exc As Exception
            ' Only the message is kept; the original exception type and stack trace are not passed
            ' on to the caller.
            Throw New Exception(exc.Message)
        End Try
    End Function

    ''' <summary>
    ''' Fills one DSDeklaracijaERP with a declaration and three child tables, all matched on the
    ''' same document number.
    ''' </summary>
    Public Function GetCustumsDocument(ByVal BrojDokumenta As String) As DSDeklaracijaERP
        Dim cnLogistic As New SqlConnection(GeneralFunctions.ConnString)
        Dim cmCommand As New SqlCommand
        Dim daAdapter As New SqlDataAdapter
        Dim docData As New DSDeklaracijaERP

        Try
            cmCommand.Connection = cnLogistic
            daAdapter.SelectCommand = cmCommand
            cmCommand.CommandText = "SELECT * FROM Deklaracija WHERE BrojDokumenta=@BrojDokumenta"
            cmCommand.Parameters.Clear()
            ' This single parameter stays on the command for the three queries below, where only
            ' the text changes. Those queries must keep the name @BrojDokumenta even though their
            ' column is BrojDeklaracije.
            cmCommand.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDokumenta
            ' A number with no match leaves the tables empty rather than raising an error.
            daAdapter.Fill(docData.Deklaracija)

            cmCommand.CommandText = "SELECT * FROM DeklaracijaNaimenovanje WHERE BrojDeklaracije=@BrojDokumenta"
            daAdapter.Fill(docData.DeklaracijaNaimenovanje)

            cmCommand.CommandText = "SELECT * FROM DeklaracijaObracun WHERE BrojDeklaracije=@BrojDokumenta"
            daAdapter.Fill(docData.DeklaracijaObracun)

            cmCommand.CommandText = "SELECT * FROM NaimPrilozeneIsprave WHERE BrojDeklaracije=@BrojDokumenta"
            daAdapter.Fill(docData.NaimPrilozeneIsprave)

            Return docData

        Catch exc As Exception
            Throw New Exception(exc.Message)
        End Try
    End Function

    Public Function GetSummDecl(ByVal BrojDokumenta As String) As DSSazetaERP

        Dim cnLogistic As New SqlConnection(GeneralFunctions.ConnString)
        Dim cmCommand As New SqlCommand
        Dim daAdapter As New SqlDataAdapter
        Dim docData As New DSSazetaERP

        Try
            cmCommand.Connection = cnLogistic
            daAdapter.SelectCommand = cmCommand

            cmCommand.CommandText = "SELECT * FROM SazetaDeklaracija WHERE BrojDokumenta=@BrojDokumenta"
            cmCommand.Parameters.Clear()
            ' As above, this one parameter is reused by all four fills, so each later query must
            ' keep the @BrojDokumenta name.
            cmCommand.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDokumenta
            daAdapter.Fill(docData.SazetaDeklaracija)

            cmCommand.CommandText = "SELECT * FROM SazetaDeklaracijaNaimenovanje WHERE BrojDeklaracije=@BrojDokumenta"
            daAdapter.Fill(docData.SazetaDeklaracijaNaimenovanje)

            cmCommand.CommandText = "SELECT * FROM SpecifikacijaVozilaSD WHERE BrojDeklaracije=@BrojDokumenta"
            daAdapter.Fill(docData.SpecifikacijaVozilaSD)

            cmCommand.CommandText = "SELECT * FROM ERPPrimalac WHERE BrojDokumenta=@BrojDokumenta"
            daAdapter.Fill(docData.ERPPrimalac)

            Return docData
        Catch exc As Exception
            Throw New Exception(exc.Message)
        End Try

    End Function

    Public Function GetCustDocType(custProc As Integer) As Integer
        Dim cnLogistic As New SqlConnection(GeneralFunctions.ConnString)
        Dim cmCommand As New SqlCommand

        Try
            cmCommand.Connection = cnLogistic
            cmCommand.CommandText = "SELECT PosaoVrstaID FROM vPostupak WHERE PostupakID=@PostupakID"
            cmCommand.Parameters.Clear()
            cmCommand.Parameters.Add("@PostupakID", SqlDbType.Int).Value = custProc
            cnLogistic.Open()
            ' If no row matches, ExecuteScalar returns Nothing, which CInt turns into 0. A NULL
            ' PosaoVrstaID instead fails the conversion and is rethrown.
            Return CInt(cmCommand.ExecuteScalar)
        Catch exc As Exception
            Throw New Exception(exc.Message)
        Finally
            cmCommand.Dispose()
            cnLogistic.Close()
            cnLogistic.Dispose()
        End Try
    End Function

    Public Sub SaveCustDocStatus(brojDokumenta As String, docStatus As Integer)
        Dim cnLogistic As New SqlConnection(GeneralFunctions.ConnString)
        Dim cmCommand As New SqlCommand
        Try
            cmCommand.Connection = cnLogistic
            cnLogistic.Open()
            cmCommand.CommandType = CommandType.Text
            ' Both branches set TStatus to 2, so the row ends up the same whether it is new or
            ' existing. StatusDate takes the calling machine's local time.
            cmCommand.CommandText = "IF NOT EXISTS(SELECT * FROM CGTDoc WHERE DocNo=@DocNo) BEGIN INSERT INTO CGTDoc (DocNo,DocStatus,StatusDate,TStatus) VALUES(@DocNo,@DocStatus,@StatusDate,2) END ELSE BEGIN UPDATE CGTDoc SET DocStatus=@DocStatus, StatusDate = @StatusDate, TStatus = 2  WHERE DocNo = @DocNo END"
            cmCommand.Parameters.Clear()
            cmCommand.Parameters.Add("@DocNo", SqlDbType.VarChar).Value = brojDokumenta
            cmCommand.Parameters.Add("@DocStatus", SqlDbType.Int).Value = docStatus
            cmCommand.Parameters.Add("@StatusDate", SqlDbType.DateTime).Value = Date.Now
            cmCommand.ExecuteNonQuery()

        Catch exc As Exception
            Throw New Exception(exc.Message)
        Finally
            cmCommand.Dispose()
            cnLogistic.Close()
            cnLogistic.Dispose()
        End Try
    End Sub

    Public Function GetCDForStatusUpdate() As DSCGTDoc
        Dim cnLogistic As New SqlConnection(GeneralFunctions.ConnString)
        Dim cmCommand As New SqlCommand
        Dim daAdapter As New SqlDataAdapter
        Dim statusData As New DSCGTDoc
        Try
            cmCommand.Connection = cnLogistic
            ' These are the rows CancelCustDoc moved to TStatus 1. SetTStatusForCGTDoc moves them
            ' on to 2, which also keeps them out of GetCustDocs.
            cmCommand.CommandText = "SELECT * FROM CGTDoc WHERE TStatus = 1"
            daAdapter.SelectCommand = cmCommand
            daAdapter.Fill(statusData.CGTDoc)
            Return statusData
        Catch exc As Exception
            Throw New Exception(exc.Message)
        End Try
    End Function

    Public Function SetTStatusForCGTDoc(brojDokumenta As String) As DSCGTDoc
        Dim cnLogistic As New SqlConnection(GeneralFunctions.ConnString)
        Dim cmCommand As New SqlCommand
        Dim daAdapter As New SqlDataAdapter
        Dim statusData As New DSCGTDoc
        Try
            cmCommand.Connection = cnLogistic
            cnLogistic.Open()
            cmCommand.CommandType = CommandType.Text
            ' If no row has this number, the update changes nothing and the set returned below is
            ' empty.
            cmCommand.CommandText = "UPDATE CGTDoc SET TStatus = 2 WHERE DocNo = @DocNo"
            cmCommand.Parameters.Clear()
            cmCommand.Parameters.Add("@DocNo", SqlDbType.VarChar).Value = brojDokumenta
            cmCommand.ExecuteNonQuery()

            ' The document's CGTDoc row as it now stands is returned.
            cmCommand.CommandText = "SELECT * FROM CGTDoc WHERE DocNo = @DocNo"
            ' Fill leaves an already open connection open, so the Finally block is what closes it.
            daAdapter.SelectCommand = cmCommand
            daAdapter.Fill(statusData.CGTDoc)
            Return statusData
        Catch exc As Exception
            Throw New Exception(exc.Message)
        Finally
            cmCommand.Dispose()
            cnLogistic.Close()
            cnLogistic.Dispose()
        End Try
    End Function

    Public Sub CancelCustDoc(brojDokumenta As String)
        Dim cnLogistic As New SqlConnection(GeneralFunctions.ConnString)
        Dim cmCommand As New SqlCommand

        Try
            cmCommand.Connection = cnLogistic
            cnLogistic.Open()
            cmCommand.CommandType = CommandType.Text
            ' DocStatus becomes 3 in both branches, but TStatus does not. A number not yet in
            ' CGTDoc gets TStatus 0, so GetCustDocs keeps listing it. An existing row gets TStatus
            ' 1, so GetCDForStatusUpdate picks it up and GetCustDocs drops it.
            cmCommand.CommandText = "IF NOT EXISTS(SELECT * FROM CGTDoc WHERE DocNo=@DocNo) BEGIN INSERT INTO CGTDoc (DocNo,DocStatus,StatusDate,TStatus) VALUES(@DocNo,3,@StatusDate,0) END ELSE BEGIN UPDATE CGTDoc SET DocStatus=3, StatusDate = @StatusDate, TStatus = 1 WHERE DocNo = @DocNo END"
            cmCommand.Parameters.Clear()
            cmCommand.Parameters.Add("@DocNo", SqlDbType.VarChar).Value = brojDokumenta
            cmCommand.Parameters.Add("@StatusDate", SqlDbType.DateTime).Value = Date.Now
            cmCommand.ExecuteNonQuery()

        Catch exc As Exception
            Throw New Exception(exc.Message)
        Finally
            cmCommand.Dispose()
            cnLogistic.Close()
            cnLogistic.Dispose()
        End Try
    End Sub

    Public Sub ConfirmCustDoc(brojDokumenta As String)
        Dim cnLogistic As New SqlConnection(GeneralFunctions.ConnString)
        Dim cmCommand As New SqlCommand

        Try
            cmCommand.Connection = cnLogistic
            cnLogistic.Open()
            cmCommand.CommandType = CommandType.Text
            cmCommand.CommandText = "SELECT ISNULL(DocStatus,-1) FROM CGTDoc WHERE DocNo = @DocNo"
            cmCommand.Parameters.Clear()
            cmCommand.Parameters.Add("@DocNo", SqlDbType.VarChar).Value = brojDokumenta
            ' ISNULL turns a NULL DocStatus into -1, and a missing row returns Nothing, which CInt
            ' makes 0. Neither value equals 2, so both cases go on to confirm.
            Dim status As Integer = CInt(cmCommand.ExecuteScalar)
            ' Only DocStatus 2 is refused. A row left at 3 by CancelCustDoc can still be
            ' confirmed.
            If status = 2 Then
                Throw New Exception("Ne možete podtvrditi dokument sa datim statusom!")
            Else

                ' Either branch leaves DocStatus 2 and TStatus 0. The document then matches the
                ' TStatus 0 clause of GetCustDocs, and any later confirm call for it is refused.
                cmCommand.CommandText = "IF NOT EXISTS(SELECT * FROM CGTDoc WHERE DocNo=@DocNo) BEGIN INSERT INTO CGTDoc (DocNo,DocStatus,StatusDate,TStatus) VALUES(@DocNo,2,@StatusDate,0) END ELSE BEGIN UPDATE CGTDoc SET DocStatus=2, StatusDate = @StatusDate, TStatus = 0 WHERE DocNo = @DocNo END"
                ' The parameters are rebuilt because this statement also needs @StatusDate. @DocNo
                ' gets the same value as before.
                cmCommand.Parameters.Clear()
                cmCommand.Parameters.Add("@DocNo", SqlDbType.VarChar).Value = brojDokumenta
                cmCommand.Parameters.Add("@StatusDate", SqlDbType.DateTime).Value = Date.Now
                cmCommand.ExecuteNonQuery()
            End If

        Catch exc As Exception
            ' Unlike the other methods, this one appends the exception's Source and passes on the
            ' original's inner exception, not the original itself. The refusal thrown above also
            ' comes out through this wrapper.
            Throw New Exception(exc.Message & ", " & exc.Source, exc.InnerException)
        Finally
            cmCommand.Dispose()
            cnLogistic.Close()
            cnLogistic.Dispose()
        End Try
    End Sub
End Class
