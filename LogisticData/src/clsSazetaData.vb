' Saves and loads summary declarations and their vehicle specification rows in SQL Server, mostly
' through stored procedures. A declaration is a header plus numbered item rows.
' SnimiSazetuDeklaraciju is the entry point for saving. It asks ProveriDeklaraciju whether the
' document number exists, then sends the header and every item down the insert or the update path
' inside one transaction. The Izmena byte array travels with the declaration and with single-item
' calls as a timestamp parameter, and the save paths copy back the value the header procedure
' leaves in it. Each database method builds its own connection from GeneralFunctions.ConnString,
' and the class has no fields, so calls share no state.
Imports Logistic.Documents
Imports Logistic.General

Public Class clsSazetaData

    ''' <summary>
    ''' The existence check alone picks insert or update, and it runs on its own connection, before
    ''' and outside the save transaction. For example, if ProveriDeklaraciju reports the number as
    ''' present, the update procedures run with that number; otherwise the insert path runs and
    ''' Sazeta.BrojDokumenta is replaced by the number the database returns. Callers get no result
    ''' back from this function; the outcome is written onto Sazeta.
    ''' </summary>
    Public Function SnimiSazetuDeklaraciju(ByVal Sazeta As clsSazetaDeklaracija)
        If ProveriDeklaraciju(Sazeta.BrojDokumenta) Then
            AzurirajDeklaraciju(Sazeta)
        Else
            SnimiNovuDeklaraciju(Sazeta)
        End If

    End Function

    ''' <summary>
    ''' Inserts the header and then each item on one connection and one transaction, so a failure on
    ''' any item also rolls back the header. The document number is not sent in: it comes back from
    ''' the header procedure and is stamped onto every item before that item is inserted.
    ''' </summary>
    Private Sub SnimiNovuDeklaraciju(ByVal Sazeta As clsSazetaDeklaracija)
        Dim Konekcija As New SqlClient.SqlConnection(GeneralFunctions.ConnString)
        Dim cmd As New SqlClient.SqlCommand
        Dim cmd2 As New SqlClient.SqlCommand
        Dim Item As clsSazetaNaimenovanje
        Dim ArgBroj As SqlClient.SqlParameter
        Dim BRDek As String = ""


        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "usp_InsertSazetaDeklaracija"

        ' Stays unassigned until BeginTransaction succeeds; the Catch tests it for Nothing, so a
        ' failure in Open skips the rollback.
        Dim SqlTrans As SqlClient.SqlTransaction

        Try
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@BrojOriginalDokumenta", SqlDbType.VarChar).Value = Sazeta.BrojOriginalDokumenta
            cmd.Parameters.Add("@OrgJedID", SqlDbType.VarChar).Value = Sazeta.OrgJedID
            cmd.Parameters.Add("@KorisnikID", SqlDbType.VarChar).Value = Sazeta.KorisnikID
            cmd.Parameters.Add("@Pozicija", SqlDbType.NVarChar).Value = Sazeta.Pozicija
            cmd.Parameters.Add("@Opis", SqlDbType.NVarChar).Value = Sazeta.Opis
            cmd.Parameters.Add("@VrstaDokumentaID", SqlDbType.Int).Value = Sazeta.VrstaDokumentaID
            ' The document type is fixed to TipDokumenta.Deklaracija rather than taken from
            ' Sazeta. The vehicle specification value below is always zero for a new header, while
            ' the update path sends Sazeta's own value.
            cmd.Parameters.Add("@TipDokumenta", SqlDbType.TinyInt).Value = TipDokumenta.Deklaracija
            cmd.Parameters.Add("@Postupak", SqlDbType.Int).Value = Sazeta.Postupak
            cmd.Parameters.Add("@SpecifikacijaVozila", SqlDbType.TinyInt).Value = 0
            cmd.Parameters.Add("@Napomena", SqlDbType.NVarChar).Value = Sazeta.Napomena
            cmd.Parameters.Add("@RUB1P1", SqlDbType.NVarChar).Value = Sazeta.RUB1P1
            cmd.Parameters.Add("@RUB1P2", SqlDbType.NVarChar).Value = Sazeta.RUB1P2
            cmd.Parameters.Add("@RUB1P3", SqlDbType.NVarChar).Value = Sazeta.RUB1P3
            cmd.Parameters.Add("@RUB2P1", SqlDbType.NVarChar).Value = Sazeta.RUB2P1
            cmd.Parameters.Add("@RUB2P2", SqlDbType.NVarChar).Value = Sazeta.RUB2P2
            cmd.Parameters.Add("@RUB2P3", SqlDbType.NVarChar).Value = Sazeta.RUB2P3
            cmd.Parameters.Add("@RUB2P4", SqlDbType.NVarChar).Value = Sazeta.RUB2P4
            cmd.Parameters.Add("@RUB2P5", SqlDbType.NVarChar).Value = Sazeta.RUB2P5
            cmd.Parameters.Add("@RUB2P6", SqlDbType.NVarChar).Value = Sazeta.RUB2P6
            cmd.Parameters.Add("@RUB3P1", SqlDbType.NVarChar).Value = Sazeta.RUB3P1
            cmd.Parameters.Add("@RUB3P2", SqlDbType.NVarChar).Value = Sazeta.RUB3P2
            cmd.Parameters.Add("@RUB3P3", SqlDbType.NVarChar).Value = Sazeta.RUB3P3
            cmd.Parameters.Add("@RUB4P1", SqlDbType.NVarChar).Value = Sazeta.RUB4P1
            cmd.Parameters.Add("@RUB4P2", SqlDbType.NVarChar).Value = Sazeta.RUB4P2
            cmd.Parameters.Add("@RUB5P1", SqlDbType.NVarChar).Value = Sazeta.RUB5P1
            cmd.Parameters.Add("@RUB5P2", SqlDbType.NVarChar).Value = Sazeta.RUB5P2
            cmd.Parameters.Add("@RUB6P1", SqlDbType.NVarChar).Value = Sazeta.RUB6P1
            cmd.Parameters.Add("@RUB6P2", SqlDbType.NVarChar).Value = Sazeta.RUB6P2
            cmd.Parameters.Add("@RUB6P3", SqlDbType.NVarChar).Value = Sazeta.RUB6P3
            cmd.Parameters.Add("@RUB6P4", SqlDbType.NVarChar).Value = Sazeta.RUB6P4
            cmd.Parameters.Add("@RUB6P5", SqlDbType.NVarChar).Value = Sazeta.RUB6P5
            cmd.Parameters.Add("@RUB12P1", SqlDbType.NVarChar).Value = Sazeta.RUB12P1
            cmd.Parameters.Add("@RUB12P2", SqlDbType.NVarChar).Value = Sazeta.RUB12P2
            cmd.Parameters.Add("@RUB12P3", SqlDbType.NVarChar).Value = Sazeta.RUB12P3
            cmd.Parameters.Add("@RUBAP1", SqlDbType.NVarChar).Value = Sazeta.RUBAP1
            cmd.Parameters.Add("@RUBAP2", SqlDbType.NVarChar).Value = Sazeta.RUBAP2
            cmd.Parameters.Add("@RUBCP1", SqlDbType.NVarChar).Value = Sazeta.RUBCP1

            ' Output parameter through which the database assigns the document number. An output
            ' VarChar parameter must declare a length, and 14 also caps what is read back at 14
            ' characters.
            ArgBroj = cmd.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar, 14)
            ArgBroj.Direction = ParameterDirection.Output

            ' InputOutput timestamp: the object's current Izmena goes in, and whatever the
            ' procedure leaves in the parameter is read back after execution.
            Dim Izmena = New SqlClient.SqlParameter("@Izmena", SqlDbType.Timestamp)
            Izmena.Direction = ParameterDirection.InputOutput
            Izmena.Value = Sazeta.Izmena
            cmd.Parameters.Add(Izmena)

            ' The transaction can only begin once the connection is open. Both commands must carry
            ' it, because SqlClient rejects a command on a connection with a pending transaction
            ' unless its Transaction property is set.
            Konekcija.Open()
            cmd.Connection = Konekcija
            SqlTrans = Konekcija.BeginTransaction
            cmd.Transaction = SqlTrans
            cmd.ExecuteNonQuery()
            BRDek = cmd.Parameters("@BrojDokumenta").Value

            ' The number and Izmena are written onto Sazeta before the items run and before
            ' commit. If an item insert then fails and everything rolls back, Sazeta still holds
            ' the values from the rolled-back insert.
            Sazeta.BrojDokumenta = BRDek

            Sazeta.Izmena = Izmena.Value

            ' An empty Naimenovanja collection inserts only the header. Each item's
            ' BrojDeklaracije is also set in memory, so the caller's items carry the new number.
            For Each Item In Sazeta.Naimenovanja

                Item.BrojDeklaracije = Sazeta.BrojDokumenta

                cmd2.CommandType = CommandType.StoredProcedure
                cmd2.CommandText = "usp_InsertSazetaNaimenovanje"
                ' cmd2 is reused for every item, so its parameters are cleared on each pass to
                ' stop them piling up across iterations.
                cmd2.Parameters.Clear()
                cmd2.Parameters.Add("@BrojDeklaracije", SqlDbType.VarChar).Value = Sazeta.BrojDokumenta
                cmd2.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = Item.RedniBroj
                cmd2.Parameters.Add("@RUB8P1", SqlDbType.NVarChar).Value = Item.RUB8P1
                cmd2.Parameters.Add("@RUB8P2", SqlDbType.NVarChar).Value = Item.RUB8P2
                cmd2.Parameters.Add("@RUB9P1", SqlDbType.NVarChar).Value = Item.RUB9P1
                cmd2.Parameters.Add("@RUB9P2", SqlDbType.NVarChar).Value = Item.RUB9P2
                cmd2.Parameters.Add("@RUB9P3", SqlDbType.NVarChar).Value = Item.RUB9P3
                cmd2.Parameters.Add("@RUB10P1", SqlDbType.Money).Value = Item.RUB10P1
                cmd2.Parameters.Add("@RUB11P1", SqlDbType.NVarChar).Value = Item.RUB11P1
                cmd2.Parameters.Add("@RUB11P2", SqlDbType.NVarChar).Value = Item.RUB11P2
                cmd2.Parameters.Add("@RUB11P3", SqlDbType.NVarChar).Value = Item.RUB11P3
                cmd2.Parameters.Add("@RUB11P4", SqlDbType.NVarChar).Value = Item.RUB11P4
                cmd2.Parameters.Add("@RUB11P5", SqlDbType.NVarChar).Value = Item.RUB11P5
                cmd2.Parameters.Add("@RUBBP1", SqlDbType.NVarChar).Value = Item.RUBBP1

                cmd2.Parameters.Add("@MRN", SqlDbType.VarChar).Value = Item.MRN
                ' Every item insert receives the header's Izmena as just returned by the header
                ' procedure, not the value the caller held before the save.
                cmd2.Parameters.Add("@Izmena", SqlDbType.Timestamp).Value = Sazeta.Izmena

                cmd2.Connection = Konekcija
                cmd2.Transaction = SqlTrans
                cmd2.ExecuteNonQuery()
            Next

            SqlTrans.Commit()
        Catch ex As Exception
            ' The new exception carries only the original message; its type and inner exception
            ' are not passed on.
            If SqlTrans IsNot Nothing Then SqlTrans.Rollback()
            Throw New Exception(ex.Message)
        Finally
            ' Runs on both success and failure; closing the connection also ends any transaction
            ' still pending on it.
            cmd.Dispose()
            cmd2.Dispose()
            Konekcija.Close()
            Konekcija.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Updates the header identified by Sazeta.BrojDokumenta, then each item by declaration number
    ''' and RedniBroj, all in one transaction. Unlike the insert path it sends Datum and Sazeta's
    ''' own SpecifikacijaVozila. It neither adds nor removes items; DodajSazetaNaimenovanje and
    ''' ObrisiNaimenovanje exist for that.
    ''' </summary>
    Private Sub AzurirajDeklaraciju(ByVal Sazeta As clsSazetaDeklaracija)
        Dim Konekcija As New SqlClient.SqlConnection(GeneralFunctions.ConnString)
        Dim cmd As New SqlClient.SqlCommand
        Dim cmd2 As New SqlClient.SqlCommand
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "usp_UpdateSazetaDeklaracija"

        Dim item As clsSazetaNaimenovanje
        Dim SqlTrans As SqlClient.SqlTransaction
        Try
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = Sazeta.BrojDokumenta
            cmd.Parameters.Add("@OrgJedID", SqlDbType.VarChar).Value = Sazeta.OrgJedID
            cmd.Parameters.Add("@KorisnikID", SqlDbType.VarChar).Value = Sazeta.KorisnikID
            cmd.Parameters.Add("@Pozicija", SqlDbType.NVarChar).Value = Sazeta.Pozicija
            cmd.Parameters.Add("@Opis", SqlDbType.NVarChar).Value = Sazeta.Opis
            cmd.Parameters.Add("@VrstaDokumentaID", SqlDbType.Int).Value = Sazeta.VrstaDokumentaID
            cmd.Parameters.Add("@TipDokumenta", SqlDbType.TinyInt).Value = TipDokumenta.Deklaracija
            cmd.Parameters.Add("@Postupak", SqlDbType.Int).Value = Sazeta.Postupak
            cmd.Parameters.Add("@SpecifikacijaVozila", SqlDbType.TinyInt).Value = Sazeta.SpecifikacijaVozila
            cmd.Parameters.Add("@Napomena", SqlDbType.NVarChar).Value = Sazeta.Napomena
            cmd.Parameters.Add("@Datum", SqlDbType.DateTime).Value = Sazeta.Datum
            cmd.Parameters.Add("@RUB1P1", SqlDbType.NVarChar).Value = Sazeta.RUB1P1
            cmd.Parameters.Add("@RUB1P2", SqlDbType.NVarChar).Value = Sazeta.RUB1P2
            cmd.Parameters.Add("@RUB1P3", SqlDbType.NVarChar).Value = Sazeta.RUB1P3
            cmd.Parameters.Add("@RUB2P1", SqlDbType.NVarChar).Value = Sazeta.RUB2P1
            cmd.Parameters.Add("@RUB2P2", SqlDbType.NVarChar).Value = Sazeta.RUB2P2
            cmd.Parameters.Add("@RUB2P3", SqlDbType.NVarChar).Value = Sazeta.RUB2P3
            cmd.Parameters.Add("@RUB2P4", SqlDbType.NVarChar).Value = Sazeta.RUB2P4
            cmd.Parameters.Add("@RUB2P5", SqlDbType.NVarChar).Value = Sazeta.RUB2P5
            cmd.Parameters.Add("@RUB2P6", SqlDbType.NVarChar).Value = Sazeta.RUB2P6
            cmd.Parameters.Add("@RUB3P1", SqlDbType.NVarChar).Value = Sazeta.RUB3P1
            cmd.Parameters.Add("@RUB3P2", SqlDbType.NVarChar).Value = Sazeta.RUB3P2
            cmd.Parameters.Add("@RUB3P3", SqlDbType.NVarChar).Value = Sazeta.RUB3P3
            cmd.Parameters.Add("@RUB4P1", SqlDbType.NVarChar).Value = Sazeta.RUB4P1
            cmd.Parameters.Add("@RUB4P2", SqlDbType.NVarChar).Value = Sazeta.RUB4P2
            cmd.Parameters.Add("@RUB5P1", SqlDbType.NVarChar).Value = Sazeta.RUB5P1
            cmd.Parameters.Add("@RUB5P2", SqlDbType.NVarChar).Value = Sazeta.RUB5P2
            cmd.Parameters.Add("@RUB6P1", SqlDbType.NVarChar).Value = Sazeta.RUB6P1
            cmd.Parameters.Add("@RUB6P2", SqlDbType.NVarChar).Value = Sazeta.RUB6P2
            cmd.Parameters.Add("@RUB6P3", SqlDbType.NVarChar).Value = Sazeta.RUB6P3
            cmd.Parameters.Add("@RUB6P4", SqlDbType.NVarChar).Value = Sazeta.RUB6P4
            cmd.Parameters.Add("@RUB6P5", SqlDbType.NVarChar).Value = Sazeta.RUB6P5
            cmd.Parameters.Add("@RUB12P1", SqlDbType.NVarChar).Value = Sazeta.RUB12P1
            cmd.Parameters.Add("@RUB12P2", SqlDbType.NVarChar).Value = Sazeta.RUB12P2
            cmd.Parameters.Add("@RUB12P3", SqlDbType.NVarChar).Value = Sazeta.RUB12P3
            cmd.Parameters.Add("@RUBAP1", SqlDbType.NVarChar).Value = Sazeta.RUBAP1
            cmd.Parameters.Add("@RUBAP2", SqlDbType.NVarChar).Value = Sazeta.RUBAP2
            cmd.Parameters.Add("@RUBCP1", SqlDbType.NVarChar).Value = Sazeta.RUBCP1

            ' Only the header procedure receives this timestamp; the item updates below do not
            ' send Izmena.
            Dim Izmena = New SqlClient.SqlParameter("@Izmena", SqlDbType.Timestamp)
            Izmena.Direction = ParameterDirection.InputOutput
            Izmena.Value = Sazeta.Izmena
            cmd.Parameters.Add(Izmena)

            Konekcija.Open()
            cmd.Connection = Konekcija
            SqlTrans = Konekcija.BeginTransaction
            cmd.Transaction = SqlTrans
            cmd.ExecuteNonQuery()

            For Each item In Sazeta.Naimenovanja

                cmd2.CommandType = CommandType.StoredProcedure
                cmd2.CommandText = "usp_UpdateSazetaNaimenovanje"
                cmd2.Parameters.Clear()
                cmd2.Parameters.Add("@BrojDeklaracije", SqlDbType.VarChar).Value = Sazeta.BrojDokumenta
                cmd2.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = item.RedniBroj
                cmd2.Parameters.Add("@RUB8P1", SqlDbType.NVarChar).Value = item.RUB8P1
                cmd2.Parameters.Add("@RUB8P2", SqlDbType.NVarChar).Value = item.RUB8P2
                cmd2.Parameters.Add("@RUB9P1", SqlDbType.NVarChar).Value = item.RUB9P1
                cmd2.Parameters.Add("@RUB9P2", SqlDbType.NVarChar).Value = item.RUB9P2
                cmd2.Parameters.Add("@RUB9P3", SqlDbType.NVarChar).Value = item.RUB9P3
                cmd2.Parameters.Add("@RUB10P1", SqlDbType.Money).Value = item.RUB10P1
                cmd2.Parameters.Add("@RUB11P1", SqlDbType.NVarChar).Value = item.RUB11P1
                cmd2.Parameters.Add("@RUB11P2", SqlDbType.NVarChar).Value = item.RUB11P2
                cmd2.Parameters.Add("@RUB11P3", SqlDbType.NVarChar).Value = item.RUB11P3
                cmd2.Parameters.Add("@RUB11P4", SqlDbType.NVarChar).Value = item.RUB11P4
                cmd2.Parameters.Add("@RUB11P5", SqlDbType.NVarChar).Value = item.RUB11P5
                cmd2.Parameters.Add("@RUBBP1", SqlDbType.NVarChar).Value = item.RUBBP1

                cmd2.Parameters.Add("@MRN", SqlDbType.NVarChar).Value = item.MRN
                ' BrojRedova is sent only on the item update path; the item insert calls in this
                ' class never pass it.
                cmd2.Parameters.Add("@BrojRedova", SqlDbType.Int).Value = item.BrojRedova

                cmd2.Connection = Konekcija
                cmd2.Transaction = SqlTrans
                cmd2.ExecuteNonQuery()

            Next

            SqlTrans.Commit()
            ' Izmena is copied back only after commit, so after any failure Sazeta keeps the
            ' timestamp it came in with.
            Sazeta.Izmena = Izmena.Value
        Catch ex As Exception
            If SqlTrans IsNot Nothing Then SqlTrans.Rollback()
            ' Here the message is extended with the exception's Source, and the original inner
            ' exception, if any, is passed on.
            Throw New Exception(ex.Message & ", " & ex.Source, ex.InnerException)
        Finally
            cmd.Dispose()
            cmd2.Dispose()
            Konekcija.Close()
            Konekcija.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Inserts one item outside the full save, in its own single-statement transaction. The caller
    ''' puts the declaration number on the item and passes the header's current Izmena separately.
    ''' Nothing is read back, so the caller's copy of Izmena is not refreshed here.
    ''' </summary>
    Public Sub DodajSazetaNaimenovanje(ByVal Naimenovanje As clsSazetaNaimenovanje, ByVal Izmena As Byte())
        Dim Connection As New SqlClient.SqlConnection(GeneralFunctions.ConnString)
        Dim cmd As New SqlClient.SqlCommand
        Dim Transaction As SqlClient.SqlTransaction

        Try
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "usp_InsertSazetaNaimenovanje"
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@BrojDeklaracije", SqlDbType.VarChar).Value = Naimenovanje.BrojDeklaracije
            cmd.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = Naimenovanje.RedniBroj
            cmd.Parameters.Add("@RUB8P1", SqlDbType.NVarChar).Value = Naimenovanje.RUB8P1
            cmd.Parameters.Add("@RUB8P2", SqlDbType.NVarChar).Value = Naimenovanje.RUB8P2
            cmd.Parameters.Add("@RUB9P1", SqlDbType.NVarChar).Value = Naimenovanje.RUB9P1
            cmd.Parameters.Add("@RUB9P2", SqlDbType.NVarChar).Value = Naimenovanje.RUB9P2
            cmd.Parameters.Add("@RUB9P3", SqlDbType.NVarChar).Value = Naimenovanje.RUB9P3
            cmd.Parameters.Add("@RUB10P1", SqlDbType.Money).Value = Naimenovanje.RUB10P1
            cmd.Parameters.Add("@RUB11P1", SqlDbType.NVarChar).Value = Naimenovanje.RUB11P1
            cmd.Parameters.Add("@RUB11P2", SqlDbType.NVarChar).Value = Naimenovanje.RUB11P2
            cmd.Parameters.Add("@RUB11P3", SqlDbType.NVarChar).Value = Naimenovanje.RUB11P3
            cmd.Parameters.Add("@RUB11P4", SqlDbType.NVarChar).Value = Naimenovanje.RUB11P4
            cmd.Parameters.Add("@RUB11P5", SqlDbType.NVarChar).Value = Naimenovanje.RUB11P5
            cmd.Parameters.Add("@RUBBP1", SqlDbType.NVarChar).Value = Naimenovanje.RUBBP1
            cmd.Parameters.Add("@MRN", SqlDbType.NVarChar).Value = Naimenovanje.MRN

            cmd.Parameters.Add("@Izmena", SqlDbType.Timestamp).Value = Izmena

            Connection.Open()
            Transaction = Connection.BeginTransaction
            cmd.Connection = Connection
            cmd.Transaction = Transaction
            cmd.ExecuteNonQuery()
            Transaction.Commit()

        Catch ex As Exception
            ' Transaction is still Nothing if Open failed, so the rollback is skipped in that
            ' case.
            If Transaction IsNot Nothing Then Transaction.Rollback()
            Throw New Exception(ex.Message & ", " & ex.Source)
        Finally
            Connection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Deletes one item identified by declaration number and RedniBroj, passing the caller's Izmena
    ''' as an input timestamp. As with the single insert, nothing is read back, and this method does
    ''' not renumber the remaining items.
    ''' </summary>
    Public Sub ObrisiNaimenovanje(ByVal Naimenovanje As clsSazetaNaimenovanje, ByVal Izmena As Byte())
        Dim Connection As New SqlClient.SqlConnection(GeneralFunctions.ConnString)
        Dim cmd As New SqlClient.SqlCommand
        Dim Transaction As SqlClient.SqlTransaction
        Try
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "usp_ObrisiSazetaNaimenovanje"
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@BrojDeklaracije", SqlDbType.VarChar).Value = Naimenovanje.BrojDeklaracije
            cmd.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = Naimenovanje.RedniBroj
            cmd.Parameters.Add("@Izmena", SqlDbType.Timestamp).Value = Izmena
            Connection.Open()
            cmd.Connection = Connection
            Transaction = Connection.BeginTransaction
            cmd.Transaction = Transaction
            cmd.ExecuteNonQuery()
            Transaction.Commit()
        Catch ex As Exception
            If Transaction IsNot Nothing Then Transaction.Rollback()
            Throw New Exception(ex.Message & ", " & ex.Source, ex.InnerException)
        Finally
            cmd.Dispose()
            Connection.Close()
            Connection.Dispose()
        End Try
    End Sub

    Public Function UcitajSazetuDeklaraciju(ByVal BrojDeklaracije As String) As DSSazetaDeklaracija
        Dim Conn As New SqlClient.SqlConnection(GeneralFunctions.ConnString)
        Dim cmd As New SqlClient.SqlCommand
        Dim da As New SqlClient.SqlDataAdapter
        Dim dsSazeta As New DSSazetaDeklaracija

        cmd.Connection = Conn

        Try

            cmd.CommandText = "SELECT * FROM SazetaDeklaracija WHERE BrojDokumenta = @BrojDokumenta"
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDeklaracije

            da.SelectCommand = cmd
            ' Fill opens the closed connection itself and closes it again afterwards, so no
            ' explicit Open is needed.
            da.Fill(dsSazeta.SazetaDeklaracija)

            ' The item table is filtered on BrojDeklaracije, but the parameter keeps the name
            ' @BrojDokumenta so it matches the parameter already added.
            cmd.CommandText = "SELECT * FROM SazetaDeklaracijaNaimenovanje WHERE BrojDeklaracije = @BrojDokumenta"
            da.SelectCommand = cmd
            da.Fill(dsSazeta.SazetaDeklaracijaNaimenovanje)

            Return dsSazeta


        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            Conn.Close()
            Conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the total number of header rows across all declarations, with no filter.
    ''' </summary>
    Public Function VratiBrojDeklaracija() As Integer

        Dim cn As New SqlClient.SqlConnection(GeneralFunctions.ConnString)
        Dim cm As New SqlClient.SqlCommand
        Dim BrojDeklaracija As Integer

        cm.CommandText = "SELECT ISNULL(COUNT(*),0) FROM SazetaDeklaracija"
        cm.Connection = cn

        ' The connection is opened before the Try, so a failure here reaches the caller unwrapped
        ' and the Finally cleanup does not run.
        cn.Open()

        Try
            ' ExecuteScalar returns an Object, which is converted to Integer implicitly on
            ' assignment.
            BrojDeklaracija = cm.ExecuteScalar
            Return BrojDeklaracija
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            cm.Dispose()
            cn.Close()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads the vehicle rows for one declaration into a typed dataset; no matching rows gives an
    ''' empty table. Fill opens and closes the connection on its own.
    ''' </summary>
    Public Function UcitajSpecifikacijuVozila(ByVal BrojDeklaracije As String) As DSSpecifikacijaVozila
        Dim dsSpecifikacija As New DSSpecifikacijaVozila
        Dim da As New SqlClient.SqlDataAdapter
        Dim cn As New SqlClient.SqlConnection(GeneralFunctions.ConnString)
        Dim cmd As New SqlClient.SqlCommand

        cmd.Connection = cn
        cmd.CommandText = "SELECT * FROM SpecifikacijaVozilaSD WHERE BrojDeklaracije=@BrojDeklaracije"
        cmd.Parameters.Clear()
        cmd.Parameters.Add("@BrojDeklaracije", SqlDbType.VarChar).Value = BrojDeklaracije

        da.SelectCommand = cmd
        da.Fill(dsSpecifikacija.SpecifikacijaVozila)

        cn.Close()

        Return dsSpecifikacija

    End Function

    ''' <summary>
    ''' Sends every row of the dataset's table, in table order, to one stored procedure inside a
    ''' single transaction, so either all rows are saved or none are. The declaration number comes
    ''' from the argument, not from the rows. Open and BeginTransaction run before the Try, so
    ''' failures there bypass the rollback path.
    ''' </summary>
    Public Sub SnimiSpecifikacijuVozila(ByVal BrojDeklaracije As String, ByVal objDS As DSSpecifikacijaVozila)
        Dim Connection As New SqlClient.SqlConnection(GeneralFunctions.ConnString)
        Dim cmd As New SqlClient.SqlCommand
        Connection.Open()
        Dim Transaction As SqlClient.SqlTransaction = Connection.BeginTransaction
        cmd.Connection = Connection
        cmd.Transaction = Transaction
        Try
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "usp_SnimiSpecifikacijaVozilaSD"
            For Each row As DSSpecifikacijaVozila.SpecifikacijaVozilaRow In objDS.SpecifikacijaVozila.Rows
                ' The one command is reused for each row, so its parameters are rebuilt every
                ' time.
                cmd.Parameters.Clear()
                cmd.Parameters.Add("@BrojDeklaracije", SqlDbType.VarChar).Value = BrojDeklaracije
                cmd.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = row.RedniBroj
                cmd.Parameters.Add("@RegBroj", SqlDbType.NVarChar).Value = row.RegBroj
                cmd.Parameters.Add("@RegBrojPrikolice", SqlDbType.NVarChar).Value = row.RegBrojPrikolice
                cmd.Parameters.Add("@Zemlja", SqlDbType.NVarChar).Value = row.Zemlja

                cmd.ExecuteNonQuery()
            Next
            Transaction.Commit()
        Catch ex As Exception
            ' Transaction is assigned before the Try, so it is never Nothing here and needs no
            ' check.
            Transaction.Rollback()
            Throw New Exception(ex.Message)
        Finally
            Connection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the vehicle row with this declaration number and RedniBroj in a one-statement
    ''' transaction. As in the save method, Open and BeginTransaction run before the Try.
    ''' </summary>
    Public Sub ObrisiStavkuSpecifikacijeVozila(ByVal BrojDeklaracije As String, ByVal RedniBroj As Integer)
        Dim Connection As New SqlClient.SqlConnection(GeneralFunctions.ConnString)
        Dim cmd As New SqlClient.SqlCommand
        Connection.Open()
        Dim Transaction As SqlClient.SqlTransaction = Connection.BeginTransaction
        cmd.Connection = Connection
        cmd.Transaction = Transaction
        Try

            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "usp_ObrisiSpecifikacijuVozilaSD"
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@BrojDeklaracije", SqlDbType.VarChar).Value = BrojDeklaracije
            cmd.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = RedniBroj
            cmd.ExecuteNonQuery()
            Transaction.Commit()

        Catch ex As Exception
            Transaction.Rollback()
            Throw New Exception(ex.Message)
        Finally
            Connection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Asks a stored procedure whether a summary declaration with this number exists and returns
    ''' its bit output as a Boolean. SnimiSazetuDeklaraciju relies on this to choose update over
    ''' insert.
    ''' </summary>
    Public Function ProveriDeklaraciju(BrojDokumenta As String) As Boolean
        Dim Conn As New SqlClient.SqlConnection(GeneralFunctions.ConnString)
        Dim cmd As New SqlClient.SqlCommand
        Dim Parametar As SqlClient.SqlParameter

        Dim Odgovor As Boolean = False
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "usp_ProveriSazetuDeklaraciju"
        cmd.Connection = Conn
        ' This overload takes its SQL type from the String value instead of naming one, unlike the
        ' other parameters in this class.
        Parametar = cmd.Parameters.Add("@BrojDokumenta", BrojDokumenta)

        Parametar = cmd.Parameters.Add("@Odgovor", SqlDbType.Bit)
        Parametar.Direction = ParameterDirection.Output
        Conn.Open()

        Try
            cmd.ExecuteNonQuery()
            ' The bit output is read after execution; True means the declaration exists.
            Odgovor = cmd.Parameters("@Odgovor").Value
            Return Odgovor

        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            cmd.Dispose()
            Conn.Close()
            Conn.Dispose()
        End Try
    End Function

End Class
