' Reads and saves application-wide settings, and keeps rows in RBClient keyed by an RB string.
' Settings are loaded from OsnovnaPodesavanja into a typed set and saved through
' usp_SnimiOsnovnaPodesavanja. SnimiInicijalnaPodesavanja saves company details, a default org
' unit and a first user together in one transaction. RBClient rows are read with
' ProveriRBKlijenta, inserted or refreshed with AzurirajRBKlijent and removed with
' ObrisiRedniBrojKlijenta; the first returns the stored DTS value and the second the database's
' current rowversion. Each method uses its own connection and closes it before returning.
Imports System.Data.SqlClient
Imports Logistic.General


Public Class clsPodesavanjeData

    ''' <summary>
    ''' Loads every OsnovnaPodesavanja row; the adapter opens and closes the connection itself.
    ''' </summary>
    Public Function UcitajOsnovnaPodesavanja() As General.DSOsnovnaPodesavanja
        Dim UcitaniDS As General.DSOsnovnaPodesavanja = New General.DSOsnovnaPodesavanja
        Dim objAdapter As New SqlDataAdapter
        Dim objConnection As SqlConnection = New SqlConnection(General.GeneralFunctions.ConnString)
        Dim objCommand As New SqlCommand

        objCommand.Connection = objConnection
        objCommand.CommandText = "SELECT * FROM OsnovnaPodesavanja"

        objAdapter.SelectCommand = objCommand

        objAdapter.Fill(UcitaniDS.OsnovnaPodesavanja)

        Return UcitaniDS

    End Function

    ''' <summary>
    ''' Writes all settings fields in one procedure call inside a transaction; on failure it rolls
    ''' back and rethrows a plain Exception carrying only the original message.
    ''' </summary>
    Public Sub SnimiOsnovnaPodesavanja(objOsnovnaPodesavanja As General.clsOsnovnaPodesavanja)
        Dim objConnection As New SqlConnection(General.GeneralFunctions.ConnString)
        Dim objCommand As New SqlCommand
        objConnection.Open()
        Dim objTransaction As SqlTransaction

        objTransaction = objConnection.BeginTransaction

        objCommand.Connection = objConnection
        objCommand.Transaction = objTransaction

        Try
            objCommand.CommandType = CommandType.StoredProcedure
            objCommand.CommandText = "usp_SnimiOsnovnaPodesavanja"

            ' Each property is bound by name to a procedure parameter, so renaming either side
            ' breaks the call. Some parameter names differ from their property names, e.g.
            ' @AdresaEPD takes EPDAdresa and @URLERP takes ERPAdresa.
            objCommand.Parameters.Clear()
            objCommand.Parameters.Add("@PIBPreduzeca", SqlDbType.VarChar).Value = objOsnovnaPodesavanja.PIBPreduzeca
            objCommand.Parameters.Add("@NazivPreduzeca", SqlDbType.NVarChar).Value = objOsnovnaPodesavanja.NazivPreduzeca
            objCommand.Parameters.Add("@AdresaPreduzeca", SqlDbType.NVarChar).Value = objOsnovnaPodesavanja.AdresaPreduzeca
            objCommand.Parameters.Add("@KontaktOsoba", SqlDbType.NVarChar).Value = objOsnovnaPodesavanja.KontaktOsoba
            objCommand.Parameters.Add("@AdresaEPD", SqlDbType.NVarChar).Value = objOsnovnaPodesavanja.EPDAdresa
            objCommand.Parameters.Add("@EPDCertURL", SqlDbType.NVarChar).Value = objOsnovnaPodesavanja.EPDCertAdresa
            objCommand.Parameters.Add("@EPDLogOUT", SqlDbType.Bit).Value = objOsnovnaPodesavanja.EPDLogOUT
            objCommand.Parameters.Add("@EPDTimeOUT", SqlDbType.Int).Value = objOsnovnaPodesavanja.EPDTimeOUT
            objCommand.Parameters.Add("@URLERP", SqlDbType.NVarChar).Value = objOsnovnaPodesavanja.ERPAdresa
            objCommand.Parameters.Add("@ERPUkljuceno", SqlDbType.Bit).Value = objOsnovnaPodesavanja.ERPUkljuceno
            objCommand.Parameters.Add("@Lozinka", SqlDbType.NVarChar).Value = objOsnovnaPodesavanja.ERPLozinka
            objCommand.Parameters.Add("@Otvaranje", SqlDbType.Int).Value = objOsnovnaPodesavanja.Otvaranje
            objCommand.Parameters.Add("@SnimanjeInterval", SqlDbType.Int).Value = objOsnovnaPodesavanja.SnimanjeInterval
            objCommand.Parameters.Add("@PregledInterval", SqlDbType.Int).Value = objOsnovnaPodesavanja.PregledInterval
            objCommand.Parameters.Add("@RokSazeta", SqlDbType.Int).Value = objOsnovnaPodesavanja.RokSazeta
            objCommand.Parameters.Add("@BackupInterval", SqlDbType.Int).Value = objOsnovnaPodesavanja.BackupInterval
            objCommand.Parameters.Add("@FormatPozicije", SqlDbType.NVarChar).Value = objOsnovnaPodesavanja.FormatPozicije
            objCommand.Parameters.Add("@StampajPoziciju", SqlDbType.Bit).Value = objOsnovnaPodesavanja.StampajPoziciju
            objCommand.Parameters.Add("@PotpisujKorisnika", SqlDbType.Bit).Value = objOsnovnaPodesavanja.PotpisujKorisnika
            objCommand.Parameters.Add("@PutanjaBackup", SqlDbType.NVarChar).Value = objOsnovnaPodesavanja.PutanjaBackup
            objCommand.Parameters.Add("@Rubrika3", SqlDbType.Bit).Value = objOsnovnaPodesavanja.Rubrika3
            objCommand.Parameters.Add("@SamoKorisnikPregled", SqlDbType.Bit).Value = objOsnovnaPodesavanja.SamoKorisnikPregled
            objCommand.Parameters.Add("@SamoKorisnikEPD", SqlDbType.Bit).Value = objOsnovnaPodesavanja.SamoKorisnikEPD
            objCommand.Parameters.Add("@CDExchangeURL", SqlDbType.NVarChar).Value = objOsnovnaPodesavanja.CDExchangeURL
            objCommand.Parameters.Add("@EPDTip", SqlDbType.Int).Value = objOsnovnaPodesavanja.EPDTip
            objCommand.Parameters.Add("@KontaktBroj", SqlDbType.NVarChar).Value = objOsnovnaPodesavanja.KontaktBroj
            objCommand.Parameters.Add("@NAPServiceURL", SqlDbType.VarChar).Value = objOsnovnaPodesavanja.NAPServiceURL

            objCommand.ExecuteNonQuery()

            objTransaction.Commit()

        Catch ex As Exception
            objTransaction.Rollback()
            Throw New Exception(ex.Message)
        Finally
            objConnection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Saves the first-run setup atomically: the three procedure calls share one command and one
    ''' transaction, so if any of them fails the earlier ones are rolled back and nothing is kept.
    ''' </summary>
    Public Sub SnimiInicijalnaPodesavanja(objOsnovnaPodesavanja As General.clsOsnovnaPodesavanja, objOrgJed As General.clsOrgJed, objKorisnik As General.clsKorisnik)
        Dim objConnection As New SqlConnection(General.GeneralFunctions.ConnString)
        Dim objCommand As New SqlCommand
        objConnection.Open()
        Dim objTransaction As SqlTransaction

        objTransaction = objConnection.BeginTransaction

        objCommand.Connection = objConnection
        objCommand.Transaction = objTransaction

        Try
            'OSNOVNA PODESAVANJA
            objCommand.CommandType = CommandType.StoredProcedure
            objCommand.CommandText = "usp_SnimiOsnovnaPodesavanja"

            ' Unlike SnimiOsnovnaPodesavanja, only the four company identity parameters are sent
            ' here, so this call passes none of the other settings fields.
            objCommand.Parameters.Clear()
            objCommand.Parameters.Add("@PIBPreduzeca", SqlDbType.VarChar).Value = objOsnovnaPodesavanja.PIBPreduzeca
            objCommand.Parameters.Add("@NazivPreduzeca", SqlDbType.NVarChar).Value = objOsnovnaPodesavanja.NazivPreduzeca
            objCommand.Parameters.Add("@AdresaPreduzeca", SqlDbType.NVarChar).Value = objOsnovnaPodesavanja.AdresaPreduzeca
            objCommand.Parameters.Add("@KontaktOsoba", SqlDbType.NVarChar).Value = objOsnovnaPodesavanja.KontaktOsoba
            objCommand.ExecuteNonQuery()

            'ORGJED
            objCommand.CommandType = CommandType.StoredProcedure
            objCommand.CommandText = "usp_SnimiOrgJed"
            ' Clear is needed because the command is reused; without it the previous procedure's
            ' parameters would be sent again to the next procedure.
            objCommand.Parameters.Clear()

            objCommand.Parameters.Add("@OrgJedID", SqlDbType.VarChar).Value = objOrgJed.OrgJedID
            objCommand.Parameters.Add("@Naziv", SqlDbType.NVarChar).Value = objOrgJed.Naziv
            objCommand.Parameters.Add("@Mesto", SqlDbType.NVarChar).Value = objOrgJed.Mesto
            objCommand.Parameters.Add("@OJNAPID", SqlDbType.NVarChar).Value = objOrgJed.OJNAPID
            ' The org unit is always sent as current with 1, whatever objOrgJed.IsCurrent holds,
            ' as in SnimiDefaultOrgJed.
            objCommand.Parameters.Add("@IsCurrent", SqlDbType.NVarChar).Value = 1
            objCommand.ExecuteNonQuery()

            'KORISNIK
            objCommand.CommandType = CommandType.StoredProcedure
            objCommand.CommandText = "usp_SnimiKorisnika"
            objCommand.Parameters.Clear()

            objCommand.Parameters.Add("@KorisnikID", SqlDbType.VarChar).Value = objKorisnik.KorisnikID
            ' The user's OrgJedID comes from objKorisnik, not from objOrgJed, so linking the user
            ' to the unit saved above depends on the caller filling it in.
            objCommand.Parameters.Add("@OrgJedID", SqlDbType.VarChar).Value = objKorisnik.OrgJedID
            objCommand.Parameters.Add("@Ime", SqlDbType.NVarChar).Value = objKorisnik.Ime
            objCommand.Parameters.Add("@Prezime", SqlDbType.NVarChar).Value = objKorisnik.Prezime
            objCommand.Parameters.Add("@KorisnickoIme", SqlDbType.NVarChar).Value = objKorisnik.KorisnickoIme
            objCommand.Parameters.Add("@Lozinka", SqlDbType.NVarChar).Value = objKorisnik.Lozinka
            objCommand.Parameters.Add("@Uloga", SqlDbType.Int).Value = objKorisnik.Uloga
            objCommand.Parameters.Add("@BrojAgenta", SqlDbType.VarChar).Value = objKorisnik.BrojAgenta

            objCommand.ExecuteNonQuery()

            objTransaction.Commit()

        Catch ex As Exception
            objTransaction.Rollback()
            Throw New Exception(ex.Message)
        Finally
            objConnection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Returns all UpdateLog rows as an untyped DataTable whose columns come from the query result.
    ''' </summary>
    Public Function UcitajUpdateLog() As DataTable
        Dim UcitaniDT As DataTable = New DataTable
        Dim objAdapter As New SqlDataAdapter
        Dim objConnection As SqlConnection = New SqlConnection(General.GeneralFunctions.ConnString)
        Dim objCommand As New SqlCommand

        objCommand.Connection = objConnection
        objCommand.CommandText = "SELECT * FROM UpdateLog"

        objAdapter.SelectCommand = objCommand

        objAdapter.Fill(UcitaniDT)

        Return UcitaniDT

    End Function

    Public Function UcitajVerzijuSQL() As String
        Dim objConnection As New SqlConnection(General.GeneralFunctions.ConnString)
        Dim objCommand As SqlCommand = New SqlCommand

        objCommand.Connection = objConnection

        Try
            objConnection.Open()

            objCommand.CommandText = "SELECT @@VERSION AS 'SQL Server Version'"

            Dim verzija As String

            verzija = CStr(objCommand.ExecuteScalar())

            Return verzija
        Catch ex As Exception
            Throw ex
        Finally
            objConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Looks up the DTS value stored for RB. With no matching row it returns the array created at
    ''' the start unchanged; with exactly one it returns the DTS column as read; with more than one
    ''' it throws. There is no Catch, so errors reach the caller as raised, and Finally closes the
    ''' connection.
    ''' </summary>
    Public Function ProveriRBKlijenta(RB As String) As Byte()
        ' Initialized so that the method has an array to return when RB is not found.
        Dim dts As Byte() = {Nothing}
        Dim brojKlijenata As Integer
        Dim objConnection As New SqlConnection(General.GeneralFunctions.ConnString)
        Dim objCommand As SqlCommand = New SqlCommand

        objCommand.Connection = objConnection
        objConnection.Open()

        Try
            objCommand.CommandText = "SELECT count(*) FROM RBClient WHERE RB=@RB"
            objCommand.Parameters.Clear()
            objCommand.Parameters.Add("@RB", SqlDbType.VarChar).Value = RB
            ' Counting first lets the duplicate case be detected before DTS is read, since
            ' ExecuteScalar alone would quietly take the first of several rows.
            brojKlijenata = CInt(objCommand.ExecuteScalar())

            If brojKlijenata = 0 Then
            ElseIf brojKlijenata = 1 Then
                objCommand.CommandText = "SELECT DTS FROM RBClient WHERE RB=@RB"
                ' If DTS is NULL the cast throws, because DBNull cannot be converted to Byte().
                dts = CType(objCommand.ExecuteScalar(), Byte())
            Else
                Throw New Exception("Grška pri proveri klijenta! > 1")
            End If
        Finally
            objConnection.Close()
        End Try

        Return dts
    End Function

    Public Function AzurirajRBKlijent(RB As String) As Byte()
        Dim objConnection As New SqlConnection(General.GeneralFunctions.ConnString)
        Dim objCommand As New SqlCommand
        objConnection.Open()
        Dim objTransaction As SqlTransaction
        Dim dts As Byte() = {Nothing}

        objTransaction = objConnection.BeginTransaction

        objCommand.Connection = objConnection
        objCommand.Transaction = objTransaction


        Try
            ' The IF NOT EXISTS branch lets one call serve both new and known RB values; the
            ' existence check and the write are separate statements inside the transaction.
            objCommand.CommandText = "IF NOT EXISTS (SELECT RB FROM RBClient WHERE RB=@RB)" & vbCrLf &
                                     "BEGIN " & vbCrLf &
                                     "INSERT INTO RBClient (RB,DT) VALUES (@RB,@Datum) " & vbCrLf &
                                     "END " & vbCrLf &
                                     "ELSE " & vbCrLf &
                                     "BEGIN " & vbCrLf &
                                     "UPDATE RBClient SET DT =@Datum WHERE RB=@RB " & vbCrLf &
                                     "END" & vbCrLf &
                                     "SET @dts = @@DBTS"

            objCommand.Parameters.Clear()
            objCommand.Parameters.Add("@RB", SqlDbType.VarChar).Value = RB
            objCommand.Parameters.Add("@Datum", SqlDbType.DateTime).Value = DateTime.Now
            ' @dts is typed as Timestamp so the 8-byte rowversion comes back as a byte array, and
            ' InputOutput lets the value be sent in and read back after execution.
            Dim outputIdParam As New SqlParameter("@dts", SqlDbType.Timestamp) With {
        .Direction = ParameterDirection.InputOutput,
        .Value = dts
    }
            objCommand.Parameters.Add(outputIdParam)
            objCommand.ExecuteNonQuery()
            objTransaction.Commit()
            ' The parameter keeps the value set by the batch once ExecuteNonQuery returns, so
            ' reading it after Commit still gives the value from inside the transaction.
            dts = CType(outputIdParam.Value, Byte())
            Return dts
        Catch ex As Exception
            objTransaction.Rollback()
            Throw New Exception(ex.Message)
        Finally
            objConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes the RBClient rows for RB inside a transaction; an RB with no rows deletes nothing
    ''' and raises no error.
    ''' </summary>
    Public Sub ObrisiRedniBrojKlijenta(RB As String)
        Dim objConnection As New SqlConnection(General.GeneralFunctions.ConnString)
        Dim objCommand As New SqlCommand
        objConnection.Open()
        Dim objTransaction As SqlTransaction

        objTransaction = objConnection.BeginTransaction

        objCommand.Connection = objConnection
        objCommand.Transaction = objTransaction

        Try
            objCommand.CommandText = "DELETE RBClient WHERE RB=@RB"
            objCommand.Parameters.Clear()
            objCommand.Parameters.Add("@RB", SqlDbType.VarChar).Value = RB

            objCommand.ExecuteNonQuery()
            objTransaction.Commit()

        Catch ex As Exception
            objTransaction.Rollback()
            Throw New Exception(ex.Message)
        Finally
            objConnection.Close()
        End Try
    End Sub


End Class
