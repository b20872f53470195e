' Reads declaration data out of SQL Server and writes status flags back to it, with every method
' opening and disposing its own connection from ConnString. Two list loaders return vDokumentacija
' rows picked by a fixed set of EPDStatus values, optionally narrowed to one KorisnikID. Two
' single-document loaders fill a typed dataset from a header table and its child tables, all keyed
' by the same document number. Three writers change flags, each inside its own transaction. No
' state is shared between calls, so they can run in any order, and each failure is rethrown as a
' plain Exception.
Imports System.Data.SqlClient

Imports Logistic.General.GeneralFunctions
Imports Logistic.General
Imports Logistic.General.DSDokumentacija
Imports Logistic.Documents

Public Class clsEPDData

    ''' <summary>
    ''' Passes the document number, document type, requested status and agent number to
    ''' usp_ObeleziZaEPD. The agent number is sent as NVarChar, while the document number goes as
    ''' VarChar.
    ''' </summary>
    Public Sub ObeleziZaEPD(ByVal BrojDokumenta As String, ByVal VrstaDokumentaID As Integer, ByVal EPDStatus As Integer, BrojAgenta As String)
        Dim dbConnection As New SqlConnection(ConnString)
        Dim dbCommand As New SqlCommand
        Dim Transakcija As SqlTransaction = Nothing
        Try
            dbCommand.CommandType = CommandType.StoredProcedure
            dbCommand.CommandText = "usp_ObeleziZaEPD"
            dbCommand.Parameters.Clear()
            dbCommand.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDokumenta
            dbCommand.Parameters.Add("@VrstaDokumentaID", SqlDbType.Int).Value = VrstaDokumentaID
            dbCommand.Parameters.Add("@EPDStatus", SqlDbType.Int).Value = EPDStatus
            dbCommand.Parameters.Add("@BrojAgenta", SqlDbType.NVarChar).Value = BrojAgenta

            dbConnection.Open()
            dbCommand.Connection = dbConnection
            ' BeginTransaction needs an open connection, so it must come after Open. The command
            ' has to be enlisted on the next line, because SqlCommand refuses to run on a
            ' connection that has a pending local transaction it is not part of.
            Transakcija = dbConnection.BeginTransaction
            dbCommand.Transaction = Transakcija
            dbCommand.ExecuteNonQuery()
            ' Commit is reached only if ExecuteNonQuery did not throw, so the procedure's changes
            ' become permanent only on success.
            Transakcija.Commit()
        Catch ex As Exception
            ' Transakcija is still Nothing when Open itself failed. The rollback therefore runs
            ' only once a transaction has actually begun.
            If Transakcija IsNot Nothing Then Transakcija.Rollback()
            ' The new exception's message joins the caught message and its Source with ", ". Its
            ' inner exception is the caught exception's own InnerException, not the caught
            ' exception itself.
            Throw New Exception(ex.Message & ", " & ex.Source, ex.InnerException)
        Finally
            ' The Finally block runs on both the success and failure paths, so the command and
            ' connection are released either way.
            dbCommand.Dispose()
            dbConnection.Close()
            dbConnection.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same open, transaction, execute and commit pattern as ObeleziZaEPD, but calls
    ''' usp_ObeleziEPDPoslat with an EPDUpdate value and no agent number.
    ''' </summary>
    Public Sub ObeleziEPDPoslat(ByVal BrojDokumenta As String, ByVal VrstaDokumentaID As Integer, ByVal EPDUpdate As Integer)
        Dim dbConnection As New SqlConnection(ConnString)
        Dim dbCommand As New SqlCommand
        Dim Transakcija As SqlTransaction = Nothing
        Try
            dbCommand.CommandType = CommandType.StoredProcedure
            dbCommand.CommandText = "usp_ObeleziEPDPoslat"
            dbCommand.Parameters.Clear()
            dbCommand.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDokumenta
            dbCommand.Parameters.Add("@VrstaDokumentaID", SqlDbType.Int).Value = VrstaDokumentaID
            dbCommand.Parameters.Add("@EPDUpdate", SqlDbType.Int).Value = EPDUpdate

            dbConnection.Open()
            dbCommand.Connection = dbConnection
            Transakcija = dbConnection.BeginTransaction
            dbCommand.Transaction = Transakcija
            dbCommand.ExecuteNonQuery()
            Transakcija.Commit()
        Catch ex As Exception
            If Transakcija IsNot Nothing Then Transakcija.Rollback()
            Throw New Exception(ex.Message & ", " & ex.Source, ex.InnerException)
        Finally
            dbCommand.Dispose()
            dbConnection.Close()
            dbConnection.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Returns vDokumentacija rows whose EPDStatus is 1 or 2. When KorisnikID is non-blank, the
    ''' rows are also limited to that user.
    ''' </summary>
    Public Function UcitajDeklaracijeZaEPDStandard(ByVal KorisnikID As String) As vDokumentacijaDataTable
        Dim dbConnection As New SqlConnection(ConnString)
        Dim dbCommand As New SqlCommand
        Dim daDeklaracija As New SqlDataAdapter
        Dim DS As New DSDokumentacija
        dbCommand.Connection = dbConnection
        Try
            dbCommand.CommandText = "SELECT * FROM vDokumentacija WHERE EPDStatus IN (1,2)"

            ' Blank input is tested after trimming. For example, "  " adds no filter and returns
            ' rows for every user, while "K1" appends " AND KorisnikID=@KorisnikID". A Nothing
            ' KorisnikID fails at Trim and surfaces through the Catch below.
            If KorisnikID.Trim <> "" Then
                dbCommand.CommandText = dbCommand.CommandText & " AND KorisnikID=@KorisnikID"
            End If
            dbCommand.Parameters.Clear()
            ' The parameter is added under the same condition that appended its placeholder, so
            ' the two checks must be kept in step.
            If KorisnikID.Trim <> "" Then
                dbCommand.Parameters.Add("@KorisnikID", SqlDbType.VarChar).Value = KorisnikID
            End If
            daDeklaracija.SelectCommand = dbCommand
            ' Fill opens the closed connection itself and closes it afterwards, which is why this
            ' method never calls Open.
            daDeklaracija.Fill(DS.vDokumentacija)
            Return DS.vDokumentacija
        Catch ex As Exception
            ' Unlike the writers, this rethrow keeps only the message, without the Source text.
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            dbConnection.Close()
            dbConnection.Dispose()
        End Try
    End Function

    Public Function UcitajDeklaracijeZaEPDCert(ByVal KorisnikID As String) As vDokumentacijaDataTable
        Dim dbConnection As New SqlConnection(ConnString)
        Dim dbCommand As New SqlCommand
        Dim daDeklaracija As New SqlDataAdapter
        Dim DS As New DSDokumentacija
        dbCommand.Connection = dbConnection
        Try
            ' Uses EPDStatus 11 or 12 instead of 1 or 2. It also keeps only rows where NAP is NULL
            ' or 0, because ISNULL turns NULL into 0 before the comparison.
            dbCommand.CommandText = "SELECT * FROM vDokumentacija WHERE EPDStatus IN (11,12) AND ISNULL(NAP,0) = 0"

            If KorisnikID.Trim <> "" Then
                dbCommand.CommandText = dbCommand.CommandText & " AND KorisnikID=@KorisnikID"
            End If
            dbCommand.Parameters.Clear()
            If KorisnikID.Trim <> "" Then
                dbCommand.Parameters.Add("@KorisnikID", SqlDbType.VarChar).Value = KorisnikID
            End If
            daDeklaracija.SelectCommand = dbCommand
            daDeklaracija.Fill(DS.vDokumentacija)
            Return DS.vDokumentacija
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            dbConnection.Close()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Fills six tables of a DSDeklaracijaEPD for one document by running six queries in turn on a
    ''' single command.
    ''' </summary>
    Public Function UcitajDeklaracijuZaEPD(ByVal BrojDokumenta As String) As DSDeklaracijaEPD
        Dim dbConnection As New SqlConnection(ConnString)
        Dim dbCommand As New SqlCommand
        Dim daDeklaracija As New SqlDataAdapter
        Dim DS As New DSDeklaracijaEPD
        dbCommand.Connection = dbConnection
        Try
            dbCommand.CommandText = "SELECT * FROM vDeklaracija WHERE BrojDokumenta = @BrojDokumenta"

            dbCommand.Parameters.Clear()
            dbCommand.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDokumenta
            daDeklaracija.SelectCommand = dbCommand
            daDeklaracija.Fill(DS.Deklaracija)

            ' The @BrojDokumenta parameter added above stays on the reused command, so each child
            ' query matches BrojDeklaracije against the same document number without adding the
            ' parameter again.
            dbCommand.CommandText = "SELECT * FROM DeklaracijaNaimenovanje WHERE BrojDeklaracije = @BrojDokumenta"
            daDeklaracija.SelectCommand = dbCommand
            daDeklaracija.Fill(DS.DeklaracijaNaimenovanje)

            dbCommand.CommandText = "SELECT * FROM DeklaracijaObracun WHERE BrojDeklaracije = @BrojDokumenta"
            daDeklaracija.SelectCommand = dbCommand
            daDeklaracija.Fill(DS.DeklaracijaObracun)

            dbCommand.CommandText = "SELECT * FROM NaimPrilozeneIsprave WHERE BrojDeklaracije = @BrojDokumenta"
            daDeklaracija.SelectCommand = dbCommand
            daDeklaracija.Fill(DS.NaimPrilozeneIsprave)

            dbCommand.CommandText = "SELECT * FROM SpecifikacijaVozila WHERE BrojDeklaracije = @BrojDokumenta"
            daDeklaracija.SelectCommand = dbCommand
            daDeklaracija.Fill(DS.SpecifikacijaVozila)

            dbCommand.CommandText = "SELECT * FROM SpecifikacijaIsprava WHERE BrojDeklaracije = @BrojDokumenta"
            daDeklaracija.SelectCommand = dbCommand
            daDeklaracija.Fill(DS.SpecifikacijaIsprava)

            ' An unknown document number yields empty tables rather than an exception.
            Return DS
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            dbConnection.Close()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Works like UcitajDeklaracijuZaEPD for a DSSazetaEPD. The header comes from SazetaDeklaracija
    ''' by BrojDokumenta, and two child tables come by BrojDeklaracije.
    ''' </summary>
    Public Function UcitajSazetuZaEPD(ByVal BrojDokumenta As String) As DSSazetaEPD
        Dim dbConnection As New SqlConnection(ConnString)
        Dim dbCommand As New SqlCommand
        Dim daDeklaracija As New SqlDataAdapter
        Dim DS As New DSSazetaEPD
        dbCommand.Connection = dbConnection
        Try
            dbCommand.CommandText = "SELECT * FROM SazetaDeklaracija WHERE BrojDokumenta = @BrojDokumenta"

            dbCommand.Parameters.Clear()
            dbCommand.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDokumenta
            daDeklaracija.SelectCommand = dbCommand
            daDeklaracija.Fill(DS.SazetaDeklaracija)

            dbCommand.CommandText = "SELECT * FROM SazetaDeklaracijaNaimenovanje WHERE BrojDeklaracije = @BrojDokumenta"
            daDeklaracija.SelectCommand = dbCommand
            daDeklaracija.Fill(DS.SazetaDeklaracijaNaimenovanje)

            dbCommand.CommandText = "SELECT * FROM SpecifikacijaVozilaSD WHERE BrojDeklaracije = @BrojDokumenta"
            daDeklaracija.SelectCommand = dbCommand
            daDeklaracija.Fill(DS.SpecifikacijaVozilaSD)


            Return DS
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            dbConnection.Close()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Sets Autorizovan to the constant 1 on the Deklaracija rows with this document number.
    ''' </summary>
    Public Sub ObeleziJCIAutorizovan(ByVal BrojDokumenta As String)
        Dim dbConnection As New SqlConnection(ConnString)
        Dim dbCommand As New SqlCommand
        Dim Transakcija As SqlTransaction = Nothing
        Try

            ' Unlike the other writers, this one runs inline parameterised SQL rather than a
            ' stored procedure.
            dbCommand.CommandType = CommandType.Text
            dbCommand.CommandText = "UPDATE Deklaracija SET Autorizovan = @Autorizovan WHERE BrojDokumenta=@BrojDokumenta"
            dbCommand.Parameters.Clear()
            dbCommand.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDokumenta
            dbCommand.Parameters.Add("@Autorizovan", SqlDbType.Int).Value = 1

            dbConnection.Open()
            dbCommand.Connection = dbConnection
            Transakcija = dbConnection.BeginTransaction
            dbCommand.Transaction = Transakcija
            ' The affected row count is ignored, so a document number that matches no row still
            ' commits without error.
            dbCommand.ExecuteNonQuery()
            Transakcija.Commit()
        Catch ex As Exception
            If Transakcija IsNot Nothing Then Transakcija.Rollback()
            Throw New Exception(ex.Message & ", " & ex.Source, ex.InnerException)
        Finally
            dbCommand.Dispose()
            dbConnection.Close()
            dbConnection.Dispose()
        End Try
    End Sub

End Class
