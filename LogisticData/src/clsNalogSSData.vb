' Reads and writes customs orders through ADO.NET and SQL Server. The data covers the NalogSS
' header, its NalogSSIsprave document list, and two specification tables for vehicles and
' documents, each carried in a typed DataSet from Logistic.General. Every method builds its own
' SqlConnection from GeneralFunctions.ConnString, so no connection or transaction spans two calls,
' and callers must order related calls themselves. Every write runs inside a SqlTransaction that
' is committed at the end or rolled back on failure, after which the error is rethrown as a new
' Exception built from the original message. The order number BrojNaloga is the key that links all
' the tables.
Imports Logistic.General
Imports System.Data.SqlClient
Imports System.Data
''' <summary>
''' The class has no fields, so an instance keeps no state between calls and one instance can serve
''' any sequence of them.
''' </summary>
Public Class clsNalogSSData
    ''' <summary>
    ''' Loads one order into a new DSNalogSS: the matching NalogSS header rows, then its
    ''' NalogSSIsprave rows sorted by RedniBroj. An unknown number gives a dataset with both tables
    ''' empty rather than an error.
    ''' </summary>
    Public Function UcitajNalog(ByVal BrojNaloga As String) As Logistic.General.DSNalogSS
        Dim myConn As New SqlConnection(GeneralFunctions.ConnString)
        Dim myComm As New SqlCommand
        Dim myDA As New SqlDataAdapter
        Dim dsNalog As New DSNalogSS

        ' The connection is never opened here; SqlDataAdapter.Fill opens a closed connection
        ' itself and closes it again after each fill.
        myComm.Connection = myConn
        Try
            myComm.CommandText = "SELECT * FROM NalogSS WHERE BrojNaloga = @BrojNaloga"
            myComm.Parameters.Clear()
            myComm.Parameters.Add("@BrojNaloga", SqlDbType.VarChar).Value = BrojNaloga
            myDA.SelectCommand = myComm
            ' Only the table passed to Fill is loaded, so each query fills exactly one typed table
            ' of the dataset.
            myDA.Fill(dsNalog.NalogSS)

            ' The same command and its @BrojNaloga parameter are reused; only the text changes,
            ' which is why the parameter is not added again.
            myComm.CommandText = "SELECT * FROM NalogSSIsprave WHERE BrojNaloga = @BrojNaloga ORDER BY RedniBroj"
            myDA.SelectCommand = myComm
            myDA.Fill(dsNalog.NalogSSIsprave)

            Return dsNalog

        Catch ex As Exception
            ' The new exception keeps the original message and its inner exception, but not the
            ' original exception type or stack trace.
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            ' Finally runs after the Return above as well, so the connection is closed and
            ' disposed on success and on failure.
            myConn.Close()
            myConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Saves an order edited on the commercial side: the header from row 0 of NalogSS, then the
    ''' complete document list, all in one transaction. The dataset must contain at least one header
    ''' row, and only the first is sent. If the caller left BrojNaloga empty, the number produced by
    ''' the procedure is written back into the dataset, so after this call the caller holds the
    ''' stored number. The child rows also get that number stamped on them.
    ''' </summary>
    Public Sub SnimiNalogKomercijala(ByVal objDSNalog As Logistic.General.DSNalogSS)
        Dim myConn As New SqlClient.SqlConnection(GeneralFunctions.ConnString)
        Dim myComm As New SqlClient.SqlCommand
        Dim prmBroj As SqlClient.SqlParameter
        ' The command starts as a stored procedure call and is later switched to text and back,
        ' reusing one SqlCommand for all three steps.
        myComm.CommandType = CommandType.StoredProcedure
        myComm.CommandText = "usp_SnimiNalogSS"


        Dim myTrans As SqlClient.SqlTransaction
        Try
            myConn.Open()
            myComm.Connection = myConn
            ' A transaction is started only after Open succeeds; if Open fails, myTrans stays
            ' Nothing, which the Catch block checks before rolling back.
            myTrans = myConn.BeginTransaction

            myComm.Parameters.Clear()
            ' The order number is InputOutput with size 14, so the procedure can both receive an
            ' existing number and return a new one of up to 14 characters.
            prmBroj = myComm.Parameters.Add("@BrojNaloga", SqlDbType.VarChar, 14)
            prmBroj.Direction = ParameterDirection.InputOutput
            prmBroj.Value = objDSNalog.NalogSS(0).BrojNaloga
            myComm.Parameters.Add("@Pozicija", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).Pozicija
            myComm.Parameters.Add("@Postupak", SqlDbType.Int).Value = objDSNalog.NalogSS(0).Postupak
            myComm.Parameters.Add("@TipNaloga", SqlDbType.Int).Value = objDSNalog.NalogSS(0).TipNaloga
            myComm.Parameters.Add("@Opis", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).Opis
            myComm.Parameters.Add("@OJKom", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).OJKom
            myComm.Parameters.Add("@OJCar", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).OJCar
            myComm.Parameters.Add("@OJIzvrs", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).OJIzvrs
            myComm.Parameters.Add("@ReferentKomID", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).ReferentKomID
            myComm.Parameters.Add("@ReferentKomIme", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).ReferentKomIme
            myComm.Parameters.Add("@ReferentCarID", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).ReferentCarID
            myComm.Parameters.Add("@ReferentCarIme", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).ReferentCarIme
            myComm.Parameters.Add("@IzvrsilacID", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).IzvrsilacID
            myComm.Parameters.Add("@IzvrsilacIme", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).IzvrsilacIme
            myComm.Parameters.Add("@UvoznikPIB", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).UvoznikPIB
            myComm.Parameters.Add("@UvoznikNaziv", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).UvoznikNaziv
            myComm.Parameters.Add("@UvoznikAdresa", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).UvoznikAdresa
            myComm.Parameters.Add("@UvoznikZemlja", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).UvoznikZemlja
            myComm.Parameters.Add("@KorisnikPIB", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).KorisnikPIB
            myComm.Parameters.Add("@KorisnikNaziv", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).KorisnikNaziv
            myComm.Parameters.Add("@KorisnikAdresa", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).KorisnikAdresa
            myComm.Parameters.Add("@KorisnikZemlja", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).KorisnikZemlja
            myComm.Parameters.Add("@ProdavacPIB", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).ProdavacPIB
            myComm.Parameters.Add("@ProdavacNaziv", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).ProdavacNaziv
            myComm.Parameters.Add("@ProdavacAdresa", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).ProdavacAdresa
            myComm.Parameters.Add("@ProdavacZemlja", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).ProdavacZemlja
            myComm.Parameters.Add("@VrstaRobe", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).VrstaRobe
            myComm.Parameters.Add("@PakovanjeBroj", SqlDbType.Int).Value = objDSNalog.NalogSS(0).PakovanjeBroj
            myComm.Parameters.Add("@PakovanjeVrsta", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).PakovanjeVrsta
            myComm.Parameters.Add("@BrutoTezina", SqlDbType.Decimal).Value = objDSNalog.NalogSS(0).BrutoTezina
            myComm.Parameters.Add("@NetoTezina", SqlDbType.Decimal).Value = objDSNalog.NalogSS(0).NetoTezina
            myComm.Parameters.Add("@VrednostIznos", SqlDbType.Decimal).Value = objDSNalog.NalogSS(0).VrednostIznos
            myComm.Parameters.Add("@VrednostValuta", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).VrednostValuta
            myComm.Parameters.Add("@ParitetSifra", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).ParitetSifra
            myComm.Parameters.Add("@ParitetMesto", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).ParitetMesto
            myComm.Parameters.Add("@PSredstvo", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).PSredstvo
            myComm.Parameters.Add("@PSPrikolica", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).PSPrikolica
            myComm.Parameters.Add("@PSVrsta", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).PSVrsta
            myComm.Parameters.Add("@PSZemlja", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).PSZemlja
            myComm.Parameters.Add("@ZemljaPorekla", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).ZemljaPorekla
            myComm.Parameters.Add("@ZemljaOtpreme", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).ZemljaOtpreme
            myComm.Parameters.Add("@Napomena", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).Napomena
            myComm.Parameters.Add("@CIRoba", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).CIRoba
            myComm.Parameters.Add("@CIRobaNaziv", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).CIRobaNaziv
            myComm.Parameters.Add("@DatumKreiranja", SqlDbType.DateTime).Value = objDSNalog.NalogSS(0).DatumKreiranja
            myComm.Parameters.Add("@ERPStatus", SqlDbType.Bit).Value = objDSNalog.NalogSS(0).ERPStatus
            myComm.Parameters.Add("@AzuriranERP", SqlDbType.Bit).Value = objDSNalog.NalogSS(0).AzuriranERP
            myComm.Parameters.Add("@VrstaNalogaID", SqlDbType.Int).Value = objDSNalog.NalogSS(0).VrstaNalogaID
            myComm.Parameters.Add("@Kontrolnik", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).Kontrolnik
            myComm.Parameters.Add("@TarifnaOznaka", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).TarifnaOznaka
            myComm.Parameters.Add("@PrethIsprava1", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).PrethIsprava1
            myComm.Parameters.Add("@PrethIsprava2", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).PrethIsprava2
            myComm.Parameters.Add("@PrethIsprava3", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).PrethIsprava3
            myComm.Parameters.Add("@PrethIsprava4", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).PrethIsprava4
            myComm.Parameters.Add("@PrethIsprava5", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).PrethIsprava5
            myComm.Parameters.Add("@SifraGaran", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).SifraGaran
            myComm.Parameters.Add("@PIBGaran", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).PIBGaran
            myComm.Parameters.Add("@CIGaran", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).CIGaran
            myComm.Parameters.Add("@BrojGaran", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).BrojGaran
            myComm.Parameters.Add("@GodinaGaran", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).GodinaGaran
            myComm.Parameters.Add("@NamenaUvoza", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).NamenaUvoza
            myComm.Parameters.Add("@VrstaSTP", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).VrstaSTP
            myComm.Parameters.Add("@JM", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).JM
            myComm.Parameters.Add("@Kolicina", SqlDbType.Decimal).Value = objDSNalog.NalogSS(0).Kolicina
            myComm.Parameters.Add("@Skladiste1", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).Skladiste1
            myComm.Parameters.Add("@Skladiste2", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).Skladiste2
            myComm.Parameters.Add("@Skladiste3", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).Skladiste3
            myComm.Parameters.Add("@Skladiste4", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).Skladiste4
            myComm.Parameters.Add("@SpecVozila", SqlDbType.Bit).Value = objDSNalog.NalogSS(0).SpecVozila
            myComm.Parameters.Add("@SpecIsprava", SqlDbType.Bit).Value = objDSNalog.NalogSS(0).SpecIsprava
            myComm.Parameters.Add("@BrojSpecifikacije", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).BrojSpecifikacije
            myComm.Parameters.Add("@BrojJCI", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).BrojJCI
            myComm.Parameters.Add("@NaTockovima", SqlDbType.Bit).Value = objDSNalog.NalogSS(0).NaTockovima
            myComm.Parameters.Add("@BrojPrijaveVozila", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).BrojPrijaveVozila
            ' The parameter names and their order must match the procedure's declared parameters
            ' by name; any column added to the procedure needs a matching Add here.
            myComm.Parameters.Add("@StatusNaloga", SqlDbType.TinyInt).Value = objDSNalog.NalogSS(0).StatusNaloga


            ' The transaction is attached once, and the command keeps it for the later delete and
            ' child inserts, so a failure in any child row also undoes the header save.
            myComm.Transaction = myTrans
            myComm.ExecuteNonQuery()

            'prihvatanje broja naloga, ako u sp nema definisan i broj naloga u ame je unet nov broj
            If objDSNalog.NalogSS(0).BrojNaloga = "" Then
                ' Example: the header is sent with an empty number and the procedure returns a new
                ' one; that value replaces the empty string here. It is then used by the delete
                ' below and stamped on every child row.
                objDSNalog.NalogSS(0).BrojNaloga = myComm.Parameters("@BrojNaloga").Value
            End If

            ' Child rows are stored as delete-all-then-reinsert. Example: the database holds rows
            ' 1 to 3 and the dataset holds rows 1 and 2 plus row 3 marked deleted. The delete
            ' removes all three stored rows, and the loop writes back rows 1 and 2 only.
            myComm.CommandType = CommandType.Text
            myComm.CommandText = "DELETE NalogSSIsprave WHERE BrojNaloga = @BrojNaloga"
            myComm.Parameters.Clear()
            ' Parameters are cleared first because the header call left about eighty parameters on
            ' this command.
            myComm.Parameters.Add("@BrojNaloga", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).BrojNaloga
            myComm.ExecuteNonQuery()

            myComm.CommandType = CommandType.StoredProcedure
            myComm.CommandText = "usp_SnimiNalogSSIsprava"
            For Each objRed As DSNalogSS.NalogSSIspraveRow In objDSNalog.NalogSSIsprave
                ' A row deleted in the dataset is not written back, so the delete above removes it.
                If objRed.RowState = DataRowState.Deleted Then Continue For

                ' Each child row is given the header's number, which matters for a new order whose
                ' children were created before the number existed; this edits the caller's dataset
                ' rows without accepting the changes.
                objRed.BrojNaloga = objDSNalog.NalogSS(0).BrojNaloga

                ' Parameters are rebuilt for every row, since one command serves all iterations.
                myComm.Parameters.Clear()
                myComm.Parameters.Add("@BrojNaloga", SqlDbType.VarChar).Value = objRed.BrojNaloga
                myComm.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = objRed.RedniBroj
                myComm.Parameters.Add("@SifraIsprave", SqlDbType.NVarChar).Value = objRed.SifraIsprave
                myComm.Parameters.Add("@BrojIsprave", SqlDbType.NVarChar).Value = objRed.BrojIsprave
                myComm.Parameters.Add("@Napomena", SqlDbType.NVarChar).Value = objRed.Napomena

                myComm.ExecuteNonQuery()
            Next


            ' The commit happens only after the header, the delete and every child insert have
            ' succeeded; RowState values in the dataset are left as they were.
            myTrans.Commit()
        Catch ex As Exception
            If myTrans IsNot Nothing Then myTrans.Rollback()
            ' The rethrown exception carries only the message, so the caller loses the inner
            ' exception and the original type.
            Throw New Exception(ex.Message)
        Finally
            myComm.Dispose()
            ' The connection is closed but not disposed here, unlike in the read methods.
            myConn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Saves only the customs remark PrimedbaCR for the order in header row 0, through
    ''' usp_SnimiNalogSSPrimedbaCR. No other header column and no child table is sent, so other
    ''' edits in the dataset are not stored by this call.
    ''' </summary>
    Public Sub AzurirajNalogCarinski(objDSNalog As Logistic.General.DSNalogSS)
        Dim myConn As New SqlClient.SqlConnection(GeneralFunctions.ConnString)
        Dim myComm As New SqlClient.SqlCommand
        myComm.CommandType = CommandType.StoredProcedure
        myComm.CommandText = "usp_SnimiNalogSSPrimedbaCR"

        Dim myTrans As SqlClient.SqlTransaction
        Try
            myConn.Open()
            myComm.Connection = myConn
            myTrans = myConn.BeginTransaction

            myComm.Parameters.Clear()
            myComm.Parameters.Add("@BrojNaloga", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).BrojNaloga
            myComm.Parameters.Add("@PrimedbaCR", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).PrimedbaCR

            myComm.Transaction = myTrans

            myComm.ExecuteNonQuery()

            myTrans.Commit()

        Catch ex As Exception
            ' If Open throws, no transaction exists yet and only the wrapped exception is raised.
            If myTrans IsNot Nothing Then myTrans.Rollback()
            Throw New Exception(ex.Message)
        Finally
            myComm.Dispose()
            myConn.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Same pattern as AzurirajNalogCarinski, but for the executor's remark PrimedbaIzvrsilac
    ''' through usp_SnimiNalogSSPrimedbaIzvrs. Only BrojNaloga and that one column of header row 0
    ''' are sent.
    ''' </summary>
    Public Sub AzurirajNalogIzvrsilac(objDSNalog As Logistic.General.DSNalogSS)
        Dim myConn As New SqlClient.SqlConnection(GeneralFunctions.ConnString)
        Dim myComm As New SqlClient.SqlCommand
        myComm.CommandType = CommandType.StoredProcedure
        myComm.CommandText = "usp_SnimiNalogSSPrimedbaIzvrs"

        Dim myTrans As SqlClient.SqlTransaction
        Try
            myConn.Open()
            myComm.Connection = myConn
            myTrans = myConn.BeginTransaction

            myComm.Parameters.Clear()
            myComm.Parameters.Add("@BrojNaloga", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).BrojNaloga
            myComm.Parameters.Add("@PrimedbaIzvrsilac", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).PrimedbaIzvrsilac

            myComm.Transaction = myTrans

            myComm.ExecuteNonQuery()

            myTrans.Commit()

        Catch ex As Exception
            If myTrans IsNot Nothing Then myTrans.Rollback()
            Throw New Exception(ex.Message)
        Finally
            myComm.Dispose()
            myConn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the header's ERPStatus as an Integer. ISNULL turns a NULL column into 0. When no row
    ''' matches, ExecuteScalar returns Nothing, and the implicit conversion to Integer also gives 0,
    ''' so a missing order and an unset status look the same to the caller.
    ''' </summary>
    Public Function ERPStatusZaNalogSS(BrojNaloga As String) As Integer
        Dim myConn As New SqlClient.SqlConnection(GeneralFunctions.ConnString)
        Dim myComm As New SqlClient.SqlCommand

        myComm.CommandText = "SELECT ISNULL(ERPStatus,0) FROM NalogSS WHERE BrojNaloga=@BrojNaloga"
        myComm.Parameters.Clear()
        myComm.Parameters.Add("@BrojNaloga", SqlDbType.VarChar).Value = BrojNaloga

        myComm.Connection = myConn
        ' The connection is opened before the Try, so an Open failure escapes without wrapping and
        ' without the Finally cleanup.
        myConn.Open()
        Try
            ' The conversion of the returned object to Integer happens in this Return, inside the
            ' Try, so a failed conversion is caught and rewrapped too.
            Return myComm.ExecuteScalar
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            myComm.Dispose()
            myConn.Close()
            myConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the header's TipNaloga as an Integer. It uses the same lookup rules as
    ''' ERPStatusZaNalogSS: a NULL column or a missing row both come back as 0.
    ''' </summary>
    Public Function TipZaNalogSS(BrojNaloga As String) As Integer
        Dim myConn As New SqlClient.SqlConnection(GeneralFunctions.ConnString)
        Dim myComm As New SqlClient.SqlCommand

        myComm.CommandText = "SELECT ISNULL(TipNaloga,0) FROM NalogSS WHERE BrojNaloga=@BrojNaloga"
        myComm.Parameters.Clear()
        myComm.Parameters.Add("@BrojNaloga", SqlDbType.VarChar).Value = BrojNaloga

        myComm.Connection = myConn
        myConn.Open()
        Try
            Return myComm.ExecuteScalar
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            myComm.Dispose()
            myConn.Close()
            myConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Deletes the header row of one order inside a transaction. The statement touches only
    ''' NalogSS; NalogSSIsprave and the two specification tables are not changed by this call. A
    ''' number that matches nothing deletes nothing and raises no error.
    ''' </summary>
    Public Sub ObrisiNalog(ByVal BrojNaloga As String)
        Dim myConn As New SqlConnection(GeneralFunctions.ConnString)
        Dim myComm As New SqlCommand

        Dim myTrans As SqlTransaction
        Try
            myComm.CommandText = "DELETE NalogSS WHERE BrojNaloga=@BrojNaloga"
            myComm.Parameters.Clear()
            myComm.Parameters.Add("@BrojNaloga", SqlDbType.VarChar).Value = BrojNaloga
            myConn.Open()
            myComm.Connection = myConn
            myTrans = myConn.BeginTransaction
            myComm.Transaction = myTrans
            myComm.ExecuteNonQuery()
            myTrans.Commit()
        Catch ex As Exception
            If myTrans IsNot Nothing Then myTrans.Rollback()
            ' This wrapper appends the exception's Source to the message and keeps the inner
            ' exception, unlike the other write methods.
            Throw New Exception(ex.Message & ", " & ex.Source, ex.InnerException)
        Finally
            myComm.Dispose()
            myConn.Close()
            myConn.Dispose()
        End Try

    End Sub

#Region "Specifikacija vozila"

    ''' <summary>
    ''' Loads the vehicle specification rows of one order into a new DSSpecVozilaNalogSS. No ORDER
    ''' BY is given, so the rows arrive in whatever order the server returns. Fill opens and closes
    ''' the connection itself, and any SQL error reaches the caller unwrapped because there is no
    ''' Try.
    ''' </summary>
    Public Function UcitajSpecifikacijuVozila(BrojNaloga As String) As DSSpecVozilaNalogSS
        Dim objDS As New DSSpecVozilaNalogSS
        Dim ad As New SqlDataAdapter
        Dim con As New SqlConnection(GeneralFunctions.ConnString)
        Dim cmd As New SqlCommand
        cmd.Connection = con
        cmd.CommandText = "SELECT * FROM SpecVozilaNalogSS WHERE BrojNaloga=@BrojNaloga"
        cmd.Parameters.Clear()
        cmd.Parameters.Add("@BrojNaloga", System.Data.SqlDbType.VarChar).Value = BrojNaloga
        ad.SelectCommand = cmd
        ad.Fill(objDS.SpecVozilaNalogSS)
        con.Close()
        Return objDS
    End Function

    ''' <summary>
    ''' Sends every row of the vehicle table to usp_SnimiSpecVozilaNalogSS in one transaction, so
    ''' either all rows are stored or none are. Each row carries its own BrojNaloga, which is not
    ''' overwritten here, so the caller must set it. Row states in the dataset are not changed
    ''' afterwards.
    ''' </summary>
    Public Sub SnimiSpecifikacijuVozila(objDS As DSSpecVozilaNalogSS)
        Dim con As New SqlConnection(GeneralFunctions.ConnString)
        Dim cmd As New SqlCommand
        ' Open and BeginTransaction run before the Try, so a failure there is neither rolled back
        ' nor wrapped, and the connection is not closed by the Finally.
        con.Open()
        Dim tran As SqlTransaction = con.BeginTransaction
        cmd.Connection = con
        cmd.Transaction = tran
        Try
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "usp_SnimiSpecVozilaNalogSS"
            ' Parameters are cleared and rebuilt for each row, because the same command runs once
            ' per row.
            For Each objRow As DSSpecVozilaNalogSS.SpecVozilaNalogSSRow In objDS.SpecVozilaNalogSS.Rows
                cmd.Parameters.Clear()
                cmd.Parameters.Add("@BrojNaloga", SqlDbType.VarChar).Value = objRow.BrojNaloga
                cmd.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = objRow.RedniBroj
                cmd.Parameters.Add("@RegBroj", SqlDbType.NVarChar).Value = objRow.RegBroj
                cmd.Parameters.Add("@RegBrojPrikolice", SqlDbType.NVarChar).Value = objRow.RegBrojPrikolice
                cmd.Parameters.Add("@Zemlja", SqlDbType.NVarChar).Value = objRow.Zemlja
                cmd.ExecuteNonQuery()
            Next
            tran.Commit()
        Catch ex As Exception
            tran.Rollback()
            Throw New Exception(ex.Message)
        Finally
            con.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Deletes exactly one vehicle row, identified by order number and RedniBroj together. A pair
    ''' that does not exist deletes nothing and raises no error.
    ''' </summary>
    Public Sub ObrisiSpecifikacijuVozila(BrojNaloga As String, RedniBroj As Integer)
        Dim con As New SqlConnection(GeneralFunctions.ConnString)
        Dim cmd As New SqlCommand
        con.Open()
        Dim tran As SqlTransaction = con.BeginTransaction
        cmd.Connection = con
        cmd.Transaction = tran
        Try
            cmd.CommandType = CommandType.Text
            cmd.CommandText = "DELETE SpecVozilaNalogSS WHERE BrojNaloga=@BrojNaloga AND RedniBroj=@RedniBroj"
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@BrojNaloga", SqlDbType.VarChar).Value = BrojNaloga
            cmd.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = RedniBroj
            cmd.ExecuteNonQuery()
            tran.Commit()
        Catch ex As Exception
            tran.Rollback()
            Throw New Exception(ex.Message)
        Finally
            con.Close()
        End Try
    End Sub

#End Region

#Region "Specifikacija isprava"

    ''' <summary>
    ''' Loads the document specification rows of one order, with the same behavior as
    ''' UcitajSpecifikacijuVozila: no sort order, no error wrapping, and Fill managing the
    ''' connection.
    ''' </summary>
    Public Function UcitajSpecifikacijuIsprava(BrojNaloga As String) As DSSpecIspravaNalogSS
        Dim objDS As New DSSpecIspravaNalogSS
        Dim ad As New SqlDataAdapter
        Dim con As New SqlConnection(GeneralFunctions.ConnString)
        Dim cmd As New SqlCommand
        cmd.Connection = con
        cmd.CommandText = "SELECT * FROM SpecIspravaNalogSS WHERE BrojNaloga=@BrojNaloga"
        cmd.Parameters.Clear()
        cmd.Parameters.Add("@BrojNaloga", System.Data.SqlDbType.VarChar).Value = BrojNaloga
        ad.SelectCommand = cmd
        ad.Fill(objDS.SpecIspravaNalogSS)
        con.Close()
        Return objDS
    End Function


    ''' <summary>
    ''' Sends every document specification row to usp_SnimiSpecIspravaNalogSS in one transaction,
    ''' using the row's own BrojNaloga and RedniBroj as the key values.
    ''' </summary>
    Public Sub SnimiSpecifikacijuIsprava(objDS As DSSpecIspravaNalogSS)
        Dim con As New SqlConnection(GeneralFunctions.ConnString)
        Dim cmd As New SqlCommand
        con.Open()
        Dim tran As SqlTransaction = con.BeginTransaction
        cmd.Connection = con
        cmd.Transaction = tran
        Try
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "usp_SnimiSpecIspravaNalogSS"
            For Each objRow As DSSpecIspravaNalogSS.SpecIspravaNalogSSRow In objDS.SpecIspravaNalogSS
                cmd.Parameters.Clear()
                cmd.Parameters.Add("@BrojNaloga", SqlDbType.VarChar).Value = objRow.BrojNaloga
                cmd.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = objRow.RedniBroj
                cmd.Parameters.Add("@CarinskaIspostava", SqlDbType.VarChar).Value = objRow.CarinskaIspostava
                cmd.Parameters.Add("@VrstaIsprave", SqlDbType.VarChar).Value = objRow.VrstaIsprave
                cmd.Parameters.Add("@BrojIsprave", SqlDbType.VarChar).Value = objRow.BrojIsprave
                cmd.Parameters.Add("@Godina", SqlDbType.VarChar).Value = objRow.Godina
                ' Naimenovanje is sent as an Int parameter, so the row value must convert to an
                ' integer.
                cmd.Parameters.Add("@Naimenovanje", SqlDbType.Int).Value = objRow.Naimenovanje
                cmd.Parameters.Add("@BrutoMasa", SqlDbType.Decimal).Value = objRow.BrutoMasa
                cmd.Parameters.Add("@BrojKoleta", SqlDbType.Int).Value = objRow.BrojKoleta
                cmd.ExecuteNonQuery()
            Next
            tran.Commit()
            ' AcceptChanges runs only after a successful commit. After a save, every row reads
            ' Unchanged; after a failed save, the rows keep their Added or Modified states, so the
            ' caller can retry.
            objDS.SpecIspravaNalogSS.AcceptChanges()
        Catch ex As Exception
            tran.Rollback()
            Throw New Exception(ex.Message)
        Finally
            con.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Deletes one document specification row by order number and RedniBroj inside its own
    ''' transaction. This is the counterpart of ObrisiSpecifikacijuVozila.
    ''' </summary>
    Public Sub ObrisiSpecifikacijuIsprava(BrojNaloga As String, RedniBroj As Integer)
        Dim con As New SqlConnection(GeneralFunctions.ConnString)
        Dim cmd As New SqlCommand
        con.Open()
        Dim tran As SqlTransaction = con.BeginTransaction
        cmd.Connection = con
        cmd.Transaction = tran
        Try
            cmd.CommandType = CommandType.Text
            cmd.CommandText = "DELETE SpecIspravaNalogSS WHERE BrojNaloga=@BrojNaloga AND RedniBroj=@RedniBroj"
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@BrojNaloga", SqlDbType.VarChar).Value = BrojNaloga
            cmd.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = RedniBroj
            cmd.ExecuteNonQuery()
            tran.Commit()
        Catch ex As Exception
            tran.Rollback()
            Throw New Exception(ex.Message)
        Finally
            con.Close()
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Returns the header's StatusNaloga with no ISNULL. A missing row gives Nothing, which
    ''' converts to 0. A NULL column gives DBNull, and converting DBNull to Integer throws an
    ''' InvalidCastException, which is rewrapped by the Catch.
    ''' </summary>
    Public Function VratiStatusNaloga(ByVal BrojNaloga As String) As Integer
        Dim myConn As New SqlClient.SqlConnection(GeneralFunctions.ConnString)
        Dim myComm As New SqlClient.SqlCommand

        myComm.CommandText = "SELECT StatusNaloga FROM NalogSS WHERE BrojNaloga=@BrojNaloga"
        myComm.Parameters.Clear()
        myComm.Parameters.Add("@BrojNaloga", SqlDbType.VarChar).Value = BrojNaloga

        myComm.Connection = myConn
        myConn.Open()
        Try
            Return myComm.ExecuteScalar
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            myComm.Dispose()
            myConn.Close()
            myConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads ERPStatus like ERPStatusZaNalogSS but without ISNULL. A missing row still returns 0,
    ''' while a NULL column fails in the conversion to Integer and reaches the caller as a wrapped
    ''' exception.
    ''' </summary>
    Public Function DajStatusERP(BrojNaloga As String) As Integer
        Dim myConn As New SqlClient.SqlConnection(GeneralFunctions.ConnString)
        Dim myComm As New SqlClient.SqlCommand

        myComm.CommandText = "SELECT ERPStatus FROM NalogSS WHERE BrojNaloga=@BrojNaloga"

        myComm.Parameters.Clear()
        myComm.Parameters.Add("@BrojNaloga", SqlDbType.VarChar).Value = BrojNaloga

        myComm.Connection = myConn
        myConn.Open()

        Try
            Return myComm.ExecuteScalar
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            myComm.Dispose()
            myConn.Close()
            myConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Overwrites only the BrojJCI column of one header row inside a transaction, without going
    ''' through usp_SnimiNalogSS. A number that matches no order updates nothing and raises no
    ''' error.
    ''' </summary>
    Public Sub SnimiBrojJCI(BrojNaloga As String, BrojJCI As String)
        Dim con As New SqlConnection(GeneralFunctions.ConnString)
        Dim cmd As New SqlCommand
        con.Open()
        Dim tran As SqlTransaction = con.BeginTransaction
        cmd.Connection = con
        cmd.Transaction = tran
        Try
            cmd.CommandType = CommandType.Text
            cmd.CommandText = "UPDATE NalogSS SET BrojJCI=@BrojJCI WHERE BrojNaloga=@BrojNaloga"
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@BrojNaloga", System.Data.SqlDbType.VarChar).Value = BrojNaloga
            cmd.Parameters.Add("@BrojJCI", SqlDbType.VarChar).Value = BrojJCI
            cmd.ExecuteNonQuery()

            tran.Commit()
        Catch ex As Exception
            tran.Rollback()
            Throw New Exception(ex.Message)
        Finally
            con.Close()
        End Try
    End Sub


End Class
