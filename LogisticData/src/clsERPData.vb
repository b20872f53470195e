Imports System.Data.SqlClient
Imports Logistic.General
Partial Public Class clsERPData
    Public Function DajOrgJedMaxVerziju() As Integer
        Dim conn As New SqlConnection(ConnString)
        Dim cmm As New SqlCommand
        Try
            conn.Open()
            cmm.Connection = conn
            cmm.CommandText = "SELECT ISNULL(max(VerID),0) FROM OrgJed"
            ' An empty OrgJed table makes MAX return NULL, and ISNULL turns that into 0, the
            ' starting version.
            Return CInt(cmm.ExecuteScalar)
        Catch ex As Exception
            ' Callers get a plain Exception with only the message. The original exception type and
            ' stack trace are not kept.
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

    Public Sub SnimiOrgJed(ByVal objDSOrgJed As General.DSOrgJed)
        '****************************************************************************
        'Snima organizacione jedinice i na centralnom i na lokalnom serveru       
        'Korisni samo na lokalnom serveru, kada se ORGJedinice snimaju iz ERP
        '****************************************************************************
        Dim conn As New SqlConnection(ConnString)
        Dim cmm As New SqlCommand
        Dim trans As SqlTransaction

        Try
            conn.Open()
            cmm.Connection = conn
            cmm.CommandType = CommandType.StoredProcedure
            trans = conn.BeginTransaction
            cmm.Transaction = trans

            ' Rows with Vazi set are saved and all others are deleted, all in one transaction. One
            ' failing row undoes every change from this call.
            For Each OrgJed As DSOrgJed.OrgJedRow In objDSOrgJed.OrgJed
                If OrgJed.Vazi Then
                    cmm.CommandText = "usp_SnimiOrgJed"
                    ' Parameters are cleared on each pass because CommandText switches between two
                    ' procedures with different parameter sets.
                    cmm.Parameters.Clear()
                    cmm.Parameters.Add("@OrgJedID", SqlDbType.VarChar).Value = OrgJed.OrgJedID
                    cmm.Parameters.Add("@Naziv", SqlDbType.NVarChar).Value = OrgJed.Naziv
                    cmm.Parameters.Add("@Mesto", SqlDbType.NVarChar).Value = OrgJed.Mesto
                    cmm.Parameters.Add("@VerID", SqlDbType.Int).Value = OrgJed.VerID

                    cmm.ExecuteNonQuery()
                Else
                    'organizaciona jedinica treba izbrisati iz tabela
                    cmm.CommandText = "usp_ObrisiOrgJed"
                    cmm.Parameters.Clear()
                    cmm.Parameters.Add("@OrgJedID", SqlDbType.VarChar).Value = OrgJed.OrgJedID
                    cmm.ExecuteNonQuery()
                End If
            Next

            trans.Commit()

        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
    End Sub

    Public Sub SnimiKorisnike(ByVal objDSKorisnik As general.DSKorisnik)
        Dim conn As New SqlConnection(ConnString)
        Dim cmm As New SqlCommand
        Dim trans As SqlTransaction
        Dim KorisnikIDLista As String = ""

        Try
            conn.Open()
            cmm.Connection = conn
            cmm.CommandType = CommandType.StoredProcedure
            trans = conn.BeginTransaction
            cmm.Transaction = trans

            For Each Kor As General.DSKorisnik.vKorisnikRow In objDSKorisnik.vKorisnik

                ' Single quotes are doubled so each ID stays one literal inside the NOT IN list
                ' built below.
                KorisnikIDLista &= "'" & Replace(Kor.KorisnikID, "'", "''") & "',"

                cmm.CommandText = "usp_SnimiKorisnika"
                cmm.Parameters.Clear()
                cmm.Parameters.Add("@KorisnikID", SqlDbType.VarChar).Value = Kor.KorisnikID
                cmm.Parameters.Add("@OrgJedID", SqlDbType.VarChar).Value = Kor.OrgJedID
                cmm.Parameters.Add("@Ime", SqlDbType.NVarChar).Value = Kor.Ime
                cmm.Parameters.Add("@Prezime", SqlDbType.NVarChar).Value = Kor.Prezime
                cmm.Parameters.Add("@KorisnickoIme", SqlDbType.NVarChar).Value = Kor.KorisnickoIme
                cmm.Parameters.Add("@Lozinka", SqlDbType.NVarChar).Value = Kor.Lozinka
                cmm.Parameters.Add("@Uloga", SqlDbType.Int).Value = Kor.Uloga
                cmm.Parameters.Add("@BrojAgenta", SqlDbType.VarChar).Value = Kor.BrojAgenta
                cmm.Parameters.Add("@PristupniKod", SqlDbType.VarChar).Value = Kor.PristupniKod
                cmm.Parameters.Add("@SNSertifikat", SqlDbType.VarChar).Value = Kor.SNSertifikat

                cmm.ExecuteNonQuery()
            Next

            ' Removes the comma left after the last ID. The list is empty only when no rows were
            ' sent, and the delete is skipped in that case.
            If KorisnikIDLista.EndsWith(",") Then KorisnikIDLista = KorisnikIDLista.Remove(KorisnikIDLista.Length - 1, 1)

            'brisemo one koji su u AccessControl shemi a nisu poslati iz ERP-a ne mogu se obrisati po jedan, prosto se svi iz ACL shemi brišu i upisuju iz XML datoteke iz ERP-a
            If objDSKorisnik.vKorisnik.Count > 0 Then
                cmm.CommandType = CommandType.Text
                ' The list is built by concatenation rather than parameters, so every ID had its
                ' single quotes doubled above. Each ID becomes a quoted literal. For example, IDs
                ' A and O'B give 'A','O''B'. Users not in the list are deleted before commit, and
                ' the whole save is undone if any step fails.
                cmm.CommandText = "DELETE Korisnik WHERE KorisnikID NOT IN (" & KorisnikIDLista & ")"
                cmm.Parameters.Clear()
                cmm.ExecuteNonQuery()
            End If

            trans.Commit()

        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
    End Sub

    Public Sub SnimiCrnuListu(ByVal objDSCrnaLista As General.DSCrnaLista)
        '****************************************************************************
        'Snima korisnike u "Lokalnoj kopiji" nikada se ne šalje
        '****************************************************************************
        Dim conn As New SqlConnection(ConnString)
        Dim cmm As New SqlCommand
        Dim trans As SqlTransaction

        Try
            conn.Open()
            cmm.Connection = conn
            trans = conn.BeginTransaction
            cmm.Transaction = trans

            'sva lica koja su bila u listi se prvo brišu, pa se ponovo upisuju
            cmm.CommandType = CommandType.Text
            ' The whole blacklist is cleared and then refilled inside one transaction. A failure
            ' on any row rolls back to the previous list. An empty input commits an empty table.
            cmm.CommandText = "DELETE CrnaLista"
            cmm.ExecuteNonQuery()

            cmm.CommandType = CommandType.StoredProcedure

            For Each lice As General.DSCrnaLista.CrnaListaRow In objDSCrnaLista.CrnaLista

                cmm.CommandText = "usp_SnimiCrnuListu"
                cmm.Parameters.Clear()

                cmm.Parameters.Add("@PIB", SqlDbType.VarChar).Value = lice.PIB
                cmm.Parameters.Add("@Naziv", SqlDbType.NVarChar).Value = lice.Naziv
                cmm.Parameters.Add("@Napomena", SqlDbType.NVarChar).Value = lice.Napomena
                cmm.Parameters.Add("@Status", SqlDbType.TinyInt).Value = lice.Status
                cmm.ExecuteNonQuery()


            Next

            trans.Commit()

        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
    End Sub

#Region "FAKTURE i ZAHTEVI I OSTALA DOKUMENTACIJE"
    Public Function DajListuDokumenataERP() As General.DSDokumentacija
        '****************************************************************************
        'Vraca dim tabelu vDokumentacija sa svim Dokumentima za ERP
        'Lokacija: Centralni server
        '****************************************************************************
        Dim conn As New SqlConnection(ConnString)
        Dim cmm As New SqlCommand
        Dim da As New SqlDataAdapter
        Dim objDSDokumentacija As New General.DSDokumentacija
        Try
            cmm.Connection = conn
            ' Only rows with ERPStatus 1 and TipDokumenta 1 are returned.
            cmm.CommandText = "SELECT * FROM vDokumentacija WHERE ERPStatus = 1 AND TipDokumenta = 1"
            da.SelectCommand = cmm

            ' Fill opens and closes the connection itself when it is closed, so no Open or Close
            ' is needed here.
            da.Fill(objDSDokumentacija.vDokumentacija)

            Return objDSDokumentacija

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Sub PotvrdiSlanjeDokumenta(ByVal BrojDokumenta As String, ByVal VrstaDokumentaID As Integer)
        '****************************************************************************
        'Setuje dokument FALSE, tako nece svaki put biti u salje veceERP-u
        'Ovaj dokument moze biti izmenjen, i ERP nikada nece znati da je nova verzija
        'Ova aktivnost terba da se radi u okviru neke transakcije iz razloga bezbednosti
        '****************************************************************************
        Dim conn As New SqlConnection(ConnString)
        Dim cmm As New SqlCommand
        Dim trans As SqlTransaction
        Try
            cmm.Connection = conn
            conn.Open()
            trans = conn.BeginTransaction
            cmm.Transaction = trans
            cmm.CommandType = CommandType.StoredProcedure
            cmm.CommandText = "usp_PotvrdiSlanjeDokumenta"
            cmm.Parameters.Clear()
            ' The document is identified by the pair BrojDokumenta and VrstaDokumentaID. Both must
            ' match what the procedure expects.
            cmm.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDokumenta
            cmm.Parameters.Add("@VrstaDokumentaID", SqlDbType.Int).Value = VrstaDokumentaID
            cmm.ExecuteNonQuery()

            trans.Commit()
        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            ' The new exception wraps ex.InnerException, not ex itself. The caught exception's own
            ' type and stack are not attached.
            Throw New Exception(ex.Message & ", " & ex.Source, ex.InnerException)
        Finally
            cmm.Dispose()
            conn.Close()
            conn.Dispose()
        End Try
    End Sub

    Public Function ObeleziDokumentZaERP(ByVal BrojDokumenta As String, ByVal VrstaDokumentaID As Integer, ByVal Izmena As Byte()) As Byte()
        '****************************************************************************
        'U kulminaciji emitovanja ovde se dokumenat obelezava kao spreman za slanje, jer je korisnik potvrdio
        'to bi trebalo da bude samo jedna transakcija, ova funckcija vrši još jednu proveru 
        'i sprecava multi transakcije
        '****************************************************************************
        Dim conn As New SqlConnection(ConnString)
        Dim cmm As New SqlCommand
        Dim trans As SqlTransaction
        Try
            cmm.Connection = conn
            conn.Open()
            trans = conn.BeginTransaction
            cmm.Transaction = trans
            cmm.CommandType = CommandType.StoredProcedure
            cmm.CommandText = "usp_ObeleziDokumentZaERP"
            cmm.Parameters.Clear()
            cmm.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDokumenta
            cmm.Parameters.Add("@VrstaDokumentaID", SqlDbType.Int).Value = VrstaDokumentaID
            ' Timestamp is SQL Server rowversion. The caller's value is sent in, and the value the
            ' procedure writes back is returned. Callers should keep the returned bytes for their
            ' next call.
            Dim Ver As New SqlParameter("@Izmena", SqlDbType.Timestamp)
            Ver.Direction = ParameterDirection.InputOutput
            Ver.Value = Izmena
            cmm.Parameters.Add(Ver)

            cmm.ExecuteNonQuery()

            trans.Commit()
            ' The output value is read after ExecuteNonQuery has filled it. Commit does not change
            ' it.
            Return CType(Ver.Value, Byte())
        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            Throw New Exception(ex.Message & ", " & ex.Source, ex.InnerException)
        Finally
            cmm.Dispose()
            conn.Close()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' This overload calls usp_ObeleziZaERP, not usp_ObeleziDokumentZaERP, and sends no rowversion.
    ''' </summary>
    Public Sub ObeleziDokumentZaERP(ByVal BrojDokumenta As String, ByVal VrstaDokumentaID As Integer)
        '****************************************************************************
        'U kulminaciji emitovanja ovde se dokumenat obelezava kao spreman za slanje, jer je korisnik potvrdio
        'to bi trebalo da bude samo jedna transakcija, ova funckcija vrši još jednu proveru 
        'i sprecava multi transakcije

        '****************************************************************************
        Dim conn As New SqlConnection(ConnString)
        Dim cmm As New SqlCommand
        Dim trans As SqlTransaction
        Try
            cmm.Connection = conn
            conn.Open()
            trans = conn.BeginTransaction
            cmm.Transaction = trans
            cmm.CommandType = CommandType.StoredProcedure
            cmm.CommandText = "usp_ObeleziZaERP"
            cmm.Parameters.Clear()
            cmm.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDokumenta
            cmm.Parameters.Add("@VrstaDokumentaID", SqlDbType.Int).Value = VrstaDokumentaID
            cmm.ExecuteNonQuery()

            trans.Commit()
        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            Throw New Exception(ex.Message & ", " & ex.Source, ex.InnerException)
        Finally
            cmm.Dispose()
            conn.Close()
            conn.Dispose()
        End Try
    End Sub

    Public Sub ObeleziNalogSSZaERP(ByVal BrojNaloga As String)
        '****************************************************************************
        'U kulminaciji emitovanja ovde se dokumenat obelezava kao spreman za slanje, jer je korisnik potvrdio
        'to bi trebalo da bude samo jedna transakcija, ova funckcija vrši još jednu proveru 
        'i sprecava multi transakcije
        '****************************************************************************
        Dim conn As New SqlConnection(ConnString)
        Dim cmm As New SqlCommand
        Dim trans As SqlTransaction
        Try
            cmm.Connection = conn
            conn.Open()
            trans = conn.BeginTransaction
            cmm.Transaction = trans
            cmm.CommandType = CommandType.StoredProcedure
            cmm.CommandText = "usp_ObeleziNalogSSZaERP"
            cmm.Parameters.Clear()
            ' Only the order number is sent, with no document type.
            cmm.Parameters.Add("@BrojNaloga", SqlDbType.VarChar).Value = BrojNaloga
            cmm.ExecuteNonQuery()
            trans.Commit()
        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            Throw New Exception(ex.Message & ", " & ex.Source, ex.InnerException)
        Finally
            cmm.Dispose()
            conn.Close()
            conn.Dispose()
        End Try
    End Sub

    Public Sub SnimiPrimaocaZaDokument(ByVal BrojDokumenta As String, ByVal OrgJedID As String, ByVal VrstaDokumentaID As Integer)
        '****************************************************************************
        'Snima Primaoca zahteva, ERP, ili fakturu, ako ne postoji snimace se, ako postoji prebaciti ce ga se na OrgJed koji je prosledjen
        '****************************************************************************
        Dim conn As New SqlConnection(ConnString)
        Dim cmm As New SqlCommand
        Dim trans As SqlTransaction

        Try
            conn.Open()
            cmm.Connection = conn
            cmm.CommandType = CommandType.StoredProcedure
            trans = conn.BeginTransaction
            cmm.Transaction = trans

            ' A single procedure call inside a transaction. Per the header, the procedure inserts
            ' the recipient or moves an existing one to the given OrgJedID.
            cmm.CommandText = "usp_SnimiPrimaoca"
            cmm.Parameters.Clear()
            cmm.Parameters.Add("@OrgJedID", SqlDbType.VarChar).Value = OrgJedID
            cmm.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDokumenta
            cmm.Parameters.Add("@VrstaDokumentaID", SqlDbType.Int).Value = VrstaDokumentaID
            cmm.ExecuteNonQuery()
            trans.Commit()

        Catch ex As Exception
            If trans IsNot Nothing Then trans.Rollback()
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
    End Sub

    Public Function UcitajPrimaoceZaDokument(ByVal BrojDokumenta As String) As General.DSERPPrimalac
        '****************************************************************************
        'Vraca dim tabelu vERPPrimalac sa svim Primaocima zahteva, ERP ili Fakture
        'Lokacija: Lokalni, Centralni
        '****************************************************************************
        Dim conn As New SqlConnection(ConnString)
        Dim cmm As New SqlCommand
        Dim da As New SqlDataAdapter
        Dim objDSERPPrimalac As New General.DSERPPrimalac
        Try
            cmm.Connection = conn
            ' BrojDokumenta is passed as a parameter. Every recipient row for that document number
            ' is returned, whatever its VrstaDokumentaID.
            cmm.CommandText = "SELECT * FROM vERPPrimalac WHERE BrojDokumenta=@BrojDokumenta"
            cmm.Parameters.Clear()
            cmm.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDokumenta
            da.SelectCommand = cmm

            da.Fill(objDSERPPrimalac.vERPPrimalac)

            Return objDSERPPrimalac

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Sub SnimiDeklaraciju(ByVal Deklaracija As General.DSDeklaracijaERP)
        '****************************************************************************
        'Ako deklaracija sa tim brojem vec postoji, površiće se sadržaj jer je to slanje ISPRAVKA
        'Ako deklaracija sa tim brojem ne postoji sve deklaracija u ovoj vrsti deklaracija ERP je pocetna pa nema isprvke
        'na ovaj nacin se moze sacuvati novca
        '****************************************************************************
        If ProveriDeklaraciju(Deklaracija.Deklaracija(0).BrojDokumenta) Then
            AzurirajDeklaraciju(Deklaracija)
        Else
            SnimiNovuDeklaraciju(Deklaracija)
        End If
    End Sub


    Public Function ProveriDeklaraciju(ByVal BrojDokumenta As String) As Boolean
        Dim conn As New SqlConnection(ConnString)
        Dim cmm As New SqlCommand
        Dim param As SqlParameter
        cmm.CommandType = CommandType.StoredProcedure
        cmm.CommandText = "usp_ProveriDeklaraciju"
        cmm.Connection = conn

        ' This Add overload infers the SQL type from the String value.
        param = cmm.Parameters.Add("@BrojDokumenta", BrojDokumenta)
        param = cmm.Parameters.Add("@Odgovor", SqlDbType.Bit)
        param.Direction = ParameterDirection.Output
        ' Open is outside the Try. A connection failure therefore reaches the caller unwrapped,
        ' and the Finally block does not run.
        conn.Open()
        Try
            cmm.ExecuteNonQuery()
            ' If the procedure leaves @Odgovor NULL, this conversion throws.
            Return CType(cmm.Parameters("@Odgovor").Value, Boolean)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            cmm.Dispose()
            conn.Close()
            conn.Dispose()
        End Try
    End Function

#End Region

End Class
