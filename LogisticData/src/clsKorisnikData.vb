Imports Logistic.General
Imports System.Data.SqlClient

Public Class clsKorisnikData
    ''' <summary>
    ''' Fills DS.vKorisnik with every row of the vKorisnik view, ordered by ImePrezime; the adapter
    ''' manages the connection.
    ''' </summary>
    Public Function UcitajKorisnike() As General.DSKorisnik
        Dim DS As New General.DSKorisnik
        Dim da As New SqlDataAdapter
        Dim conn As New SqlClient.SqlConnection(GeneralFunctions.ConnString)
        Dim cmd As New SqlCommand

        cmd.Connection = conn
        cmd.CommandText = "SELECT * FROM vKorisnik Order By ImePrezime"
        da.SelectCommand = cmd
        da.Fill(DS.vKorisnik)

        Return DS
    End Function

    ''' <summary>
    ''' Sends all ten fields of objKorisnik to usp_SnimiKorisnika in one transaction. Unlike
    ''' SnimiKomintenta, no output parameter is read, so the object is not changed by the save.
    ''' </summary>
    Public Sub SnimiKorisnika(ByVal objKorisnik As clsKorisnik)
        Dim conn As New SqlClient.SqlConnection(GeneralFunctions.ConnString)
        Dim cmd As New SqlCommand
        conn.Open()
        Dim trans As SqlTransaction = conn.BeginTransaction()
        cmd.Connection = conn
        cmd.Transaction = trans
        Try
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "usp_SnimiKorisnika"

            cmd.Parameters.Clear()

            cmd.Parameters.Add("@KorisnikID", SqlDbType.VarChar).Value = objKorisnik.KorisnikID
            cmd.Parameters.Add("@OrgJedID", SqlDbType.VarChar).Value = objKorisnik.OrgJedID
            cmd.Parameters.Add("@Ime", SqlDbType.NVarChar).Value = objKorisnik.Ime
            cmd.Parameters.Add("@Prezime", SqlDbType.NVarChar).Value = objKorisnik.Prezime
            cmd.Parameters.Add("@KorisnickoIme", SqlDbType.NVarChar).Value = objKorisnik.KorisnickoIme
            cmd.Parameters.Add("@Lozinka", SqlDbType.NVarChar).Value = objKorisnik.Lozinka
            cmd.Parameters.Add("@Uloga", SqlDbType.Int).Value = objKorisnik.Uloga
            cmd.Parameters.Add("@BrojAgenta", SqlDbType.VarChar).Value = objKorisnik.BrojAgenta
            cmd.Parameters.Add("@PristupniKod", SqlDbType.VarChar).Value = objKorisnik.PristupniKod
            cmd.Parameters.Add("@SNSertifikat", SqlDbType.VarChar).Value = objKorisnik.SNSertifikat

            cmd.ExecuteNonQuery()

            trans.Commit()
        Catch ex As Exception
            trans.Rollback()
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Matches KorisnickoIme and Lozinka exactly as passed. When nothing matches, DS.vKorisnik is
    ''' simply left empty and no error is raised.
    ''' </summary>
    Public Function UcitajKorisnickiNalog(ByVal KorisnickoIme As String, ByVal Lozinka As String) As General.DSKorisnik
        Dim DS As New General.DSKorisnik
        Dim da As New SqlDataAdapter
        Dim conn As New SqlClient.SqlConnection(GeneralFunctions.ConnString)
        Dim cmd As New SqlCommand

        cmd.Connection = conn
        da.SelectCommand = cmd
        ' The ISNULL calls turn missing BrojAgenta, PristupniKod and SNSertifikat values into
        ' empty strings. Code reading these columns therefore gets "" instead of DBNull.
        cmd.CommandText = "SELECT KorisnikID,Ime,Prezime,OrgJedID,KorisnickoIme,Lozinka,Uloga,isnull(BrojAgenta,'') as BrojAgenta, ISNULL(PristupniKod,'') as PristupniKod, ISNULL(SNSertifikat,'') as SNSertifikat FROM vKorisnik WHERE KorisnickoIme=@KorisnickoIme AND Lozinka=@Lozinka"
        cmd.Parameters.Clear()
        cmd.Parameters.Add("@KorisnickoIme", SqlDbType.NVarChar).Value = KorisnickoIme
        cmd.Parameters.Add("@Lozinka", SqlDbType.NVarChar).Value = Lozinka

        da.Fill(DS.vKorisnik)

        Return DS
    End Function

    ''' <summary>
    ''' Returns True only when exactly one Korisnik row has this KorisnikID and Uloga other than 2.
    ''' Zero rows, duplicates (a count of 2) and any exception all give False. A row with a null
    ''' Uloga is not counted, because NULL != 2 is not true in SQL.
    ''' </summary>
    Public Function ProveriKorisnikaZaSnimanje(ByVal KorisnikID As String) As Boolean
        Dim conn As New SqlClient.SqlConnection(GeneralFunctions.ConnString)
        Dim cmd As New SqlCommand

        cmd.Connection = conn
        conn.Open()

        Try
            cmd.CommandText = "SELECT COUNT(*) FROM Korisnik WHERE KorisnikID=@KorisnikID AND Uloga != 2"
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@KorisnikID", SqlDbType.NVarChar).Value = KorisnikID

            ' The boxed count from ExecuteScalar is converted implicitly to Integer.
            Dim Broj As Integer = cmd.ExecuteScalar

            If Broj = 1 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ' Unlike the other methods, this one does not rethrow, so a database failure returns
            ' the same False as a user who does not qualify.
            Return False
        Finally
            conn.Close()
        End Try

    End Function
End Class
