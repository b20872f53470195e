' Reads and writes NalogSS orders and their child tables for an exchange with an ERP system, using
' a new SqlConnection built from ConnString in every method. The two list methods return orders
' still waiting for the ERP (ERPStatus 1, TipNaloga 2) for one organisational unit, matched on
' OJCar or on OJIzvrs. PotvrdiSlanjeNalogaSS sets ERPStatus to 2, which drops an order out of both
' lists, so the expected order is list, fetch, then confirm. The three DajNalogSS getters return
' an order as dataset XML: the Kom variant with its document and specification rows, the Car and
' Izvrs variants with the header only. SnimiNalogKomercijala saves a header and replaces its three
' child tables in one transaction, while the two Azuriraj methods store only a remark column
' through a stored procedure.
Imports System.Data.SqlClient
Imports Logistic.General

Partial Public Class clsERPData

#Region "Nalog SS - Komunikacija u toku carinjenja"

    ''' <summary>
    ''' Fills only the vNalogSS table of a new DSNaloziSS with view rows whose OJCar equals the
    ''' given unit and that are not yet confirmed (ERPStatus 1) and of TipNaloga 2; a unit with no
    ''' such rows gives an empty table, not an error.
    ''' </summary>
    Public Function DajListuNalogaSSCarERP(ByVal OrgJedID As String) As DSNaloziSS

        ' The connection is never opened here because SqlDataAdapter.Fill opens a closed
        ' connection itself and closes it again when filling ends.
        Dim mySQLConn As New SqlConnection(ConnString)
        Dim mySQLCmd As New SqlCommand
        Dim mySQLDa As New SqlDataAdapter
        Dim dsoNalozi As New DSNaloziSS

        Try
            mySQLCmd.Connection = mySQLConn
            mySQLCmd.CommandText = "SELECT * FROM vNalogSS WHERE OJCar=@OrgJedID AND ERPStatus = 1 AND TipNaloga = 2"

            mySQLCmd.Parameters.Clear()
            ' The unit id goes in as a parameter, so its value never becomes part of the SQL text.
            mySQLCmd.Parameters.Add("@OrgJedID", SqlDbType.VarChar).Value = OrgJedID

            mySQLDa.SelectCommand = mySQLCmd

            mySQLDa.Fill(dsoNalozi.vNalogSS)

            Return dsoNalozi

        Catch ex As Exception
            ' Callers receive a plain Exception that carries only the original message, so they
            ' cannot catch a SqlException coming from this method.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Same query as DajListuNalogaSSCarERP but matched on OJIzvrs, so an order whose OJCar and
    ''' OJIzvrs are the same unit can appear in both lists.
    ''' </summary>
    Public Function DajListuNalogaSSIzvrsERP(ByVal OrgJedID As String) As DSNaloziSS

        Dim mySQLConn As New SqlConnection(ConnString)
        Dim mySQLCmd As New SqlCommand
        Dim mySQLDa As New SqlDataAdapter
        Dim dsoNalozi As New DSNaloziSS

        Try
            mySQLCmd.Connection = mySQLConn
            mySQLCmd.CommandText = "SELECT * FROM vNalogSS WHERE OJIzvrs=@OrgJedID AND ERPStatus = 1 AND TipNaloga = 2"

            mySQLCmd.Parameters.Clear()
            mySQLCmd.Parameters.Add("@OrgJedID", SqlDbType.VarChar).Value = OrgJedID

            mySQLDa.SelectCommand = mySQLCmd

            mySQLDa.Fill(dsoNalozi.vNalogSS)

            Return dsoNalozi

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Marks one order as sent by moving its ERPStatus from any value to 2, inside its own
    ''' transaction.
    ''' </summary>
    Public Sub PotvrdiSlanjeNalogaSS(ByVal BrojNaloga As String)
        Dim sqlCon As New SqlConnection(ConnString)
        Dim sqlCmd As New SqlCommand
        Dim sqlTrans As SqlTransaction

        Try
            sqlCmd.CommandType = CommandType.Text
            ' After this update the order no longer passes the ERPStatus = 1 filter of either list
            ' method; an unknown BrojNaloga updates zero rows and still commits without an error.
            sqlCmd.CommandText = "UPDATE NalogSS SET ERPStatus=2 WHERE BrojNaloga=@BrojNaloga"
            sqlCmd.Connection = sqlCon

            sqlCon.Open()
            ' BeginTransaction needs an open connection, and the transaction must be handed to the
            ' command before ExecuteNonQuery, otherwise ADO.NET throws InvalidOperationException
            ' for a command on a connection with a pending local transaction.
            sqlTrans = sqlCon.BeginTransaction
            sqlCmd.Transaction = sqlTrans

            sqlCmd.Parameters.Clear()
            sqlCmd.Parameters.Add("@BrojNaloga", SqlDbType.VarChar).Value = BrojNaloga

            sqlCmd.ExecuteNonQuery()

            sqlTrans.Commit()
        Catch ex As Exception
            ' sqlTrans is still Nothing when Open or BeginTransaction failed, and this check keeps
            ' a NullReferenceException from hiding the original error.
            If Not sqlTrans Is Nothing Then
                sqlTrans.Rollback()
            End If
            ' The rethrown message is the original message followed by a comma and ex.Source.
            Throw New Exception(ex.Message + ", " + ex.Source, ex.InnerException)
        Finally
            sqlCmd.Dispose()
            sqlCon.Close()
            sqlCon.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Builds the full XML of one order from four Fill calls on one DSNalogSSKomERP: the header,
    ''' the document rows, and the vehicle and document specification rows.
    ''' </summary>
    Public Function DajNalogSSKom(ByVal BrojNaloga As String) As String
        Dim mySQLConn As New SqlConnection(ConnString)
        Dim mySQLCmd As New SqlCommand
        Dim mySQLDa As New SqlDataAdapter
        Dim dsoNalog As New DSNalogSSKomERP
        mySQLCmd.Connection = mySQLConn

        Try
            mySQLCmd.CommandText = "SELECT * FROM NalogSS WHERE BrojNaloga = @BrojNaloga"
            ' The @BrojNaloga parameter is added once and reused by all four selects because
            ' Parameters is not cleared between them, so every CommandText below must keep that
            ' parameter name.
            mySQLCmd.Parameters.Clear()
            mySQLCmd.Parameters.Add("@BrojNaloga", SqlDbType.VarChar).Value = BrojNaloga
            mySQLDa.SelectCommand = mySQLCmd
            mySQLDa.Fill(dsoNalog.NalogSS)

            ' Sorting by RedniBroj makes the document rows appear in sequence order in the
            ' returned XML.
            mySQLCmd.CommandText = "SELECT * FROM NalogSSIsprave WHERE BrojNaloga = @BrojNaloga ORDER BY RedniBroj"
            mySQLDa.SelectCommand = mySQLCmd
            mySQLDa.Fill(dsoNalog.NalogSSIsprave)

            mySQLCmd.CommandText = "SELECT * FROM SpecVozilaNalogSS WHERE BrojNaloga = @BrojNaloga"
            mySQLDa.SelectCommand = mySQLCmd
            mySQLDa.Fill(dsoNalog.SpecVozilaNalogSS)

            mySQLCmd.CommandText = "SELECT * FROM SpecIspravaNalogSS WHERE BrojNaloga = @BrojNaloga"
            mySQLDa.SelectCommand = mySQLCmd
            mySQLDa.Fill(dsoNalog.SpecIspravaNalogSS)

            ' GetXml writes every table of the dataset; an unknown BrojNaloga returns the XML of
            ' an empty dataset rather than raising an error.
            Return dsoNalog.GetXml
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            ' Fill has already closed the connection, and calling Close on a closed SqlConnection
            ' does nothing, so this is harmless.
            mySQLConn.Close()
            mySQLConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns only the header row, as DSNalogSSCarERP XML; AzurirajNalogCarinski later reads
    ''' BrojNaloga and PrimedbaCR from the same dataset type.
    ''' </summary>
    Public Function DajNalogSSCar(ByVal BrojNaloga As String) As String
        Dim mySQLConn As New SqlConnection(ConnString)
        Dim mySQLCmd As New SqlCommand
        Dim mySQLDa As New SqlDataAdapter
        Dim dsoNalog As New DSNalogSSCarERP
        mySQLCmd.Connection = mySQLConn

        Try
            mySQLCmd.CommandText = "SELECT * FROM NalogSS WHERE BrojNaloga = @BrojNaloga"
            mySQLCmd.Parameters.Clear()
            mySQLCmd.Parameters.Add("@BrojNaloga", SqlDbType.VarChar).Value = BrojNaloga
            mySQLDa.SelectCommand = mySQLCmd
            mySQLDa.Fill(dsoNalog.NalogSS)

            Return dsoNalog.GetXml
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            mySQLConn.Close()
            mySQLConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Same as DajNalogSSCar but with DSNalogSSIzvrsERP, the dataset type that
    ''' AzurirajNalogIzvrsilac reads PrimedbaIzvrsilac from.
    ''' </summary>
    Public Function DajNalogSSIzvrs(ByVal BrojNaloga As String) As String
        Dim mySQLConn As New SqlConnection(ConnString)
        Dim mySQLCmd As New SqlCommand
        Dim mySQLDa As New SqlDataAdapter
        Dim dsoNalog As New DSNalogSSIzvrsERP
        mySQLCmd.Connection = mySQLConn

        Try
            mySQLCmd.CommandText = "SELECT * FROM NalogSS WHERE BrojNaloga = @BrojNaloga"
            mySQLCmd.Parameters.Clear()
            mySQLCmd.Parameters.Add("@BrojNaloga", SqlDbType.VarChar).Value = BrojNaloga
            mySQLDa.SelectCommand = mySQLCmd
            mySQLDa.Fill(dsoNalog.NalogSS)

            Return dsoNalog.GetXml
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            mySQLConn.Close()
            mySQLConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the largest numeric part of BrojNaloga among TipNaloga 1 orders, or 0 when there are
    ''' none; the caller is left to derive the next number from it.
    ''' </summary>
    Public Function DajNalogSSMaxBroj() As Int32
        Dim mySQLConn As New SqlConnection(ConnString)
        Dim mySQLCmd As New SqlCommand
        mySQLCmd.Connection = mySQLConn

        Try
            ' RIGHT keeps all but the first five characters, so a 12-character XXXXX0000042 keeps
            ' 0000042 and casts to 42; a remainder that is not numeric makes the CAST fail, and a
            ' value shorter than five characters gives RIGHT a negative length, which SQL Server
            ' rejects.
            mySQLCmd.CommandText = _
                "SELECT ISNULL(max(CAST(RIGHT(BrojNaloga,LEN(BrojNaloga)-5) as bigint)),0) FROM NalogSS WHERE TipNaloga = 1"

            mySQLCmd.Parameters.Clear()

            mySQLConn.Open()
            ' ExecuteScalar returns a bigint, and CInt throws OverflowException if the maximum is
            ' above Int32.MaxValue.
            Return CInt(mySQLCmd.ExecuteScalar)
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            mySQLConn.Close()
            mySQLConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Saves the first NalogSS row through usp_SnimiNalogSS, then deletes and rewrites the three
    ''' child tables under the resulting order number, all in one transaction that commits only if
    ''' every step succeeds.
    ''' </summary>
    Public Sub SnimiNalogKomercijala(ByVal objDSNalog As DSNalogSSKomERP)
        Dim mySQLConn As New SqlConnection(ConnString)
        Dim mySQLCmd As New SqlCommand
        ' The command starts as a stored-procedure call and is switched between Text and
        ' StoredProcedure further down as the same command object is reused.
        mySQLCmd.CommandType = CommandType.StoredProcedure
        mySQLCmd.CommandText = "usp_SnimiNalogSS"

        Dim sqlTrans As SqlTransaction
        Try
            mySQLConn.Open()
            mySQLCmd.Connection = mySQLConn
            ' An empty NalogSS table makes NalogSS(0) throw on the next lines; the catch then
            ' rolls back this fresh transaction, so nothing is written.
            sqlTrans = mySQLConn.BeginTransaction
            mySQLCmd.Parameters.Clear()
            ' BrojNaloga is InputOutput with an explicit size of 14 so that a number set by the
            ' procedure can flow back; that size is needed because an output value is limited to
            ' the declared parameter size.
            mySQLCmd.Parameters.Add("@BrojNaloga", SqlDbType.VarChar, 14).Value = objDSNalog.NalogSS(0).BrojNaloga
            mySQLCmd.Parameters("@BrojNaloga").Direction = ParameterDirection.InputOutput
            mySQLCmd.Parameters.Add("@Pozicija", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).Pozicija
            mySQLCmd.Parameters.Add("@Postupak", SqlDbType.Int).Value = objDSNalog.NalogSS(0).Postupak
            mySQLCmd.Parameters.Add("@TipNaloga", SqlDbType.Int).Value = objDSNalog.NalogSS(0).TipNaloga
            mySQLCmd.Parameters.Add("@StatusNaloga", SqlDbType.Int).Value = objDSNalog.NalogSS(0).StatusNaloga
            mySQLCmd.Parameters.Add("@Opis", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).Opis
            mySQLCmd.Parameters.Add("@OJKom", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).OJKom
            mySQLCmd.Parameters.Add("@OJCar", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).OJCar
            mySQLCmd.Parameters.Add("@OJIzvrs", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).OJIzvrs
            mySQLCmd.Parameters.Add("@ReferentKomID", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).ReferentKomID
            mySQLCmd.Parameters.Add("@ReferentKomIme", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).ReferentKomIme
            mySQLCmd.Parameters.Add("@ReferentCarID", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).ReferentCarID
            mySQLCmd.Parameters.Add("@ReferentCarIme", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).ReferentCarIme
            mySQLCmd.Parameters.Add("@IzvrsilacID", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).IzvrsilacID
            mySQLCmd.Parameters.Add("@IzvrsilacIme", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).IzvrsilacIme
            mySQLCmd.Parameters.Add("@UvoznikPIB", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).UvoznikPIB
            mySQLCmd.Parameters.Add("@UvoznikNaziv", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).UvoznikNaziv
            mySQLCmd.Parameters.Add("@UvoznikAdresa", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).UvoznikAdresa
            mySQLCmd.Parameters.Add("@UvoznikZemlja", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).UvoznikZemlja
            mySQLCmd.Parameters.Add("@KorisnikPIB", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).KorisnikPIB
            mySQLCmd.Parameters.Add("@KorisnikNaziv", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).KorisnikNaziv
            mySQLCmd.Parameters.Add("@KorisnikAdresa", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).KorisnikAdresa
            mySQLCmd.Parameters.Add("@KorisnikZemlja", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).KorisnikZemlja
            mySQLCmd.Parameters.Add("@ProdavacPIB", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).ProdavacPIB
            mySQLCmd.Parameters.Add("@ProdavacNaziv", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).ProdavacNaziv
            mySQLCmd.Parameters.Add("@ProdavacAdresa", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).ProdavacAdresa
            mySQLCmd.Parameters.Add("@ProdavacZemlja", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).ProdavacZemlja
            mySQLCmd.Parameters.Add("@VrstaRobe", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).VrstaRobe
            mySQLCmd.Parameters.Add("@PakovanjeBroj", SqlDbType.Int).Value = objDSNalog.NalogSS(0).PakovanjeBroj
            mySQLCmd.Parameters.Add("@PakovanjeVrsta", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).PakovanjeVrsta
            mySQLCmd.Parameters.Add("@BrutoTezina", SqlDbType.Decimal).Value = objDSNalog.NalogSS(0).BrutoTezina
            mySQLCmd.Parameters.Add("@NetoTezina", SqlDbType.Decimal).Value = objDSNalog.NalogSS(0).NetoTezina
            mySQLCmd.Parameters.Add("@VrednostIznos", SqlDbType.Decimal).Value = objDSNalog.NalogSS(0).VrednostIznos
            mySQLCmd.Parameters.Add("@VrednostValuta", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).VrednostValuta
            mySQLCmd.Parameters.Add("@ParitetSifra", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).ParitetSifra
            mySQLCmd.Parameters.Add("@ParitetMesto", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).ParitetMesto
            mySQLCmd.Parameters.Add("@PSredstvo", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).PSredstvo
            mySQLCmd.Parameters.Add("@PSPrikolica", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).PSPrikolica
            mySQLCmd.Parameters.Add("@PSVrsta", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).PSVrsta
            mySQLCmd.Parameters.Add("@PSZemlja", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).PSZemlja
            mySQLCmd.Parameters.Add("@ZemljaPorekla", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).ZemljaPorekla
            mySQLCmd.Parameters.Add("@ZemljaOtpreme", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).ZemljaOtpreme
            mySQLCmd.Parameters.Add("@Napomena", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).Napomena
            mySQLCmd.Parameters.Add("@CIRoba", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).CIRoba
            mySQLCmd.Parameters.Add("@CIRobaNaziv", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).CIRobaNaziv
            mySQLCmd.Parameters.Add("@DatumKreiranja", SqlDbType.DateTime).Value = objDSNalog.NalogSS(0).DatumKreiranja
            mySQLCmd.Parameters.Add("@VrstaNalogaID", SqlDbType.Int).Value = objDSNalog.NalogSS(0).VrstaNalogaID
            mySQLCmd.Parameters.Add("@Kontrolnik", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).Kontrolnik
            mySQLCmd.Parameters.Add("@TarifnaOznaka", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).TarifnaOznaka
            mySQLCmd.Parameters.Add("@PrethIsprava1", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).PrethIsprava1
            mySQLCmd.Parameters.Add("@PrethIsprava2", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).PrethIsprava2
            mySQLCmd.Parameters.Add("@PrethIsprava3", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).PrethIsprava3
            mySQLCmd.Parameters.Add("@PrethIsprava4", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).PrethIsprava4
            mySQLCmd.Parameters.Add("@PrethIsprava5", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).PrethIsprava5
            mySQLCmd.Parameters.Add("@SifraGaran", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).SifraGaran
            mySQLCmd.Parameters.Add("@PIBGaran", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).PIBGaran
            mySQLCmd.Parameters.Add("@CIGaran", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).CIGaran
            mySQLCmd.Parameters.Add("@BrojGaran", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).BrojGaran
            mySQLCmd.Parameters.Add("@GodinaGaran", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).GodinaGaran
            mySQLCmd.Parameters.Add("@NamenaUvoza", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).NamenaUvoza
            mySQLCmd.Parameters.Add("@VrstaSTP", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).VrstaSTP
            mySQLCmd.Parameters.Add("@JM", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).JM
            mySQLCmd.Parameters.Add("@Kolicina", SqlDbType.Decimal).Value = objDSNalog.NalogSS(0).Kolicina
            mySQLCmd.Parameters.Add("@Skladiste1", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).Skladiste1
            mySQLCmd.Parameters.Add("@Skladiste2", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).Skladiste2
            mySQLCmd.Parameters.Add("@Skladiste3", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).Skladiste3
            mySQLCmd.Parameters.Add("@Skladiste4", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).Skladiste4
            mySQLCmd.Parameters.Add("@SpecVozila", SqlDbType.Bit).Value = objDSNalog.NalogSS(0).SpecVozila
            mySQLCmd.Parameters.Add("@SpecIsprava", SqlDbType.Bit).Value = objDSNalog.NalogSS(0).SpecIsprava
            mySQLCmd.Parameters.Add("@BrojSpecifikacije", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).BrojSpecifikacije
            ' This method always sends AzuriranERP as 1, whatever the row holds.
            mySQLCmd.Parameters.Add("@AzuriranERP", SqlDbType.TinyInt).Value = 1
            ' Without this assignment ExecuteNonQuery would throw, because the connection already
            ' has a pending transaction.
            mySQLCmd.Transaction = sqlTrans

            mySQLCmd.ExecuteNonQuery()

            ' When the caller left BrojNaloga empty, the value the procedure wrote to the output
            ' parameter is copied into the header row, and every child row below is stamped with
            ' it.
            If objDSNalog.NalogSS(0).BrojNaloga = "" Then
                objDSNalog.NalogSS(0).BrojNaloga = CStr(mySQLCmd.Parameters("@BrojNaloga").Value)
            End If

            'Snimanje isprava
            mySQLCmd.CommandType = CommandType.Text
            ' Child rows are replaced rather than merged, so rows the caller removed from the
            ' dataset also disappear from the database; since this runs in the transaction, a
            ' failure later on restores the old rows.
            mySQLCmd.CommandText = "DELETE NalogSSIsprave WHERE BrojNaloga = @BrojNaloga"
            mySQLCmd.Parameters.Clear()
            mySQLCmd.Parameters.Add("@BrojNaloga", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).BrojNaloga
            mySQLCmd.ExecuteNonQuery()

            For Each DSRow As DSNalogSSKomERP.NalogSSIspraveRow In objDSNalog.NalogSSIsprave
                ' Switches back to the stored procedure after the text DELETE; setting it on every
                ' row has the same effect as setting it once before the loop.
                mySQLCmd.CommandType = CommandType.StoredProcedure
                mySQLCmd.CommandText = "usp_SnimiNalogSSIsprava"

                ' Writes into the caller's dataset, so after the call its document rows also carry
                ' the saved order number.
                DSRow.BrojNaloga = objDSNalog.NalogSS(0).BrojNaloga

                ' Parameters must be cleared for each row, or Add would append a second
                ' @BrojNaloga and the procedure call would fail.
                mySQLCmd.Parameters.Clear()
                mySQLCmd.Parameters.Add("@BrojNaloga", SqlDbType.VarChar).Value = DSRow.BrojNaloga
                mySQLCmd.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = DSRow.RedniBroj
                mySQLCmd.Parameters.Add("@SifraIsprave", SqlDbType.NVarChar).Value = DSRow.SifraIsprave
                mySQLCmd.Parameters.Add("@BrojIsprave", SqlDbType.NVarChar).Value = DSRow.BrojIsprave
                mySQLCmd.Parameters.Add("@Napomena", SqlDbType.NVarChar).Value = DSRow.Napomena

                mySQLCmd.ExecuteNonQuery()

            Next


            'Snimanje specifikacije vozila
            mySQLCmd.CommandType = CommandType.Text
            mySQLCmd.CommandText = "DELETE SpecVozilaNalogSS WHERE BrojNaloga = @BrojNaloga"
            mySQLCmd.Parameters.Clear()
            mySQLCmd.Parameters.Add("@BrojNaloga", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).BrojNaloga
            mySQLCmd.ExecuteNonQuery()

            ' Set once before the loop, because nothing inside the loop changes the command type.
            mySQLCmd.CommandType = CommandType.StoredProcedure
            mySQLCmd.CommandText = "usp_SnimiSpecVozilaNalogSS"

            ' Vehicle rows are stamped with the header's order number before insert, as the
            ' document rows are.
            For Each DSRow As DSNalogSSKomERP.SpecVozilaNalogSSRow In objDSNalog.SpecVozilaNalogSS.Rows
                DSRow.BrojNaloga = objDSNalog.NalogSS(0).BrojNaloga
                mySQLCmd.Parameters.Clear()
                mySQLCmd.Parameters.Add("@BrojNaloga", SqlDbType.VarChar).Value = DSRow.BrojNaloga
                mySQLCmd.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = DSRow.RedniBroj
                mySQLCmd.Parameters.Add("@RegBroj", SqlDbType.NVarChar).Value = DSRow.RegBroj
                mySQLCmd.Parameters.Add("@RegBrojPrikolice", SqlDbType.NVarChar).Value = DSRow.RegBrojPrikolice
                mySQLCmd.Parameters.Add("@Zemlja", SqlDbType.NVarChar).Value = DSRow.Zemlja

                mySQLCmd.ExecuteNonQuery()
            Next


            'Snimanje specifikacije isprava
            mySQLCmd.CommandType = CommandType.Text
            ' Same delete-then-insert replacement for the document specification rows, under the
            ' same transaction.
            mySQLCmd.CommandText = "DELETE SpecIspravaNalogSS WHERE BrojNaloga = @BrojNaloga"
            mySQLCmd.Parameters.Clear()
            mySQLCmd.Parameters.Add("@BrojNaloga", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).BrojNaloga
            mySQLCmd.ExecuteNonQuery()

            mySQLCmd.CommandType = CommandType.StoredProcedure
            mySQLCmd.CommandText = "usp_SnimiSpecIspravaNalogSS"

            ' Document specification rows are also stamped with the header's order number.
            For Each DSRow As DSNalogSSKomERP.SpecIspravaNalogSSRow In objDSNalog.SpecIspravaNalogSS
                DSRow.BrojNaloga = objDSNalog.NalogSS(0).BrojNaloga
                mySQLCmd.Parameters.Clear()
                mySQLCmd.Parameters.Add("@BrojNaloga", SqlDbType.VarChar).Value = DSRow.BrojNaloga
                mySQLCmd.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = DSRow.RedniBroj
                mySQLCmd.Parameters.Add("@CarinskaIspostava", SqlDbType.VarChar).Value = DSRow.CarinskaIspostava
                mySQLCmd.Parameters.Add("@VrstaIsprave", SqlDbType.VarChar).Value = DSRow.VrstaIsprave
                mySQLCmd.Parameters.Add("@BrojIsprave", SqlDbType.VarChar).Value = DSRow.BrojIsprave
                mySQLCmd.Parameters.Add("@Godina", SqlDbType.VarChar).Value = DSRow.Godina
                mySQLCmd.Parameters.Add("@Naimenovanje", SqlDbType.Int).Value = DSRow.Naimenovanje
                mySQLCmd.Parameters.Add("@BrutoMasa", SqlDbType.Decimal).Value = DSRow.BrutoMasa
                mySQLCmd.Parameters.Add("@BrojKoleta", SqlDbType.Int).Value = DSRow.BrojKoleta

                mySQLCmd.ExecuteNonQuery()
            Next

            ' The commit comes only after the header and all three child tables are written, so
            ' callers never see a header saved without its children.
            sqlTrans.Commit()

        Catch ex As Exception
            ' A rollback here also undoes the header save, including any order number the
            ' procedure created.
            If sqlTrans IsNot Nothing Then sqlTrans.Rollback()
            Throw New Exception(ex.Message)
        Finally
            mySQLCmd.Dispose()
            mySQLConn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Stores only PrimedbaCR for the first NalogSS row, together with an AzuriranERP flag of 1,
    ''' through usp_SnimiNalogSSPrimedbaCR; the other columns of the dataset are not sent.
    ''' </summary>
    Public Sub AzurirajNalogCarinski(ByVal objDSNalog As DSNalogSSCarERP)
        Dim mySQLConn As New SqlConnection(ConnString)
        Dim mySQLCmd As New SqlCommand
        mySQLCmd.CommandType = CommandType.StoredProcedure
        mySQLCmd.CommandText = "usp_SnimiNalogSSPrimedbaCR"

        Dim sqlTrans As SqlTransaction
        Try
            mySQLConn.Open()
            mySQLCmd.Connection = mySQLConn
            sqlTrans = mySQLConn.BeginTransaction
            mySQLCmd.Parameters.Clear()
            mySQLCmd.Parameters.Add("@BrojNaloga", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).BrojNaloga
            ' AzuriranERP is sent as Bit here, while SnimiNalogKomercijala sends it as TinyInt;
            ' both carry the value 1.
            mySQLCmd.Parameters.Add("@AzuriranERP", SqlDbType.Bit).Value = 1
            mySQLCmd.Parameters.Add("@PrimedbaCR", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).PrimedbaCR

            mySQLCmd.Transaction = sqlTrans

            mySQLCmd.ExecuteNonQuery()

            ' A single procedure call sits inside the transaction, so the commit makes the
            ' procedure's work final as one unit.
            sqlTrans.Commit()
        Catch ex As Exception
            If sqlTrans IsNot Nothing Then sqlTrans.Rollback()
            Throw New Exception(ex.Message)
        Finally
            mySQLCmd.Dispose()
            mySQLConn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Same as AzurirajNalogCarinski, but stores PrimedbaIzvrsilac through
    ''' usp_SnimiNalogSSPrimedbaIzvrs, reading from a DSNalogSSIzvrsERP of the shape DajNalogSSIzvrs
    ''' returns.
    ''' </summary>
    Public Sub AzurirajNalogIzvrsilac(ByVal objDSNalog As DSNalogSSIzvrsERP)
        Dim mySQLConn As New SqlConnection(ConnString)
        Dim mySQLCmd As New SqlCommand
        mySQLCmd.CommandType = CommandType.StoredProcedure
        mySQLCmd.CommandText = "usp_SnimiNalogSSPrimedbaIzvrs"

        Dim sqlTrans As SqlTransaction
        Try
            mySQLConn.Open()
            mySQLCmd.Connection = mySQLConn
            sqlTrans = mySQLConn.BeginTransaction
            mySQLCmd.Parameters.Clear()
            mySQLCmd.Parameters.Add("@BrojNaloga", SqlDbType.VarChar).Value = objDSNalog.NalogSS(0).BrojNaloga
            mySQLCmd.Parameters.Add("@AzuriranERP", SqlDbType.Bit).Value = 1
            ' An empty NalogSS table makes NalogSS(0) throw, and the catch rolls back the
            ' transaction opened just above.
            mySQLCmd.Parameters.Add("@PrimedbaIzvrsilac", SqlDbType.NVarChar).Value = objDSNalog.NalogSS(0).PrimedbaIzvrsilac

            mySQLCmd.Transaction = sqlTrans

            mySQLCmd.ExecuteNonQuery()

            sqlTrans.Commit()
        Catch ex As Exception
            If sqlTrans IsNot Nothing Then sqlTrans.Rollback()
            Throw New Exception(ex.Message)
        Finally
            mySQLCmd.Dispose()
            mySQLConn.Close()
        End Try
    End Sub

#End Region

End Class
