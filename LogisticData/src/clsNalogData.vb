' Moves NalogCarinjenje header rows and their NalogCarinjenjeStavka item rows between SQL Server
' and the typed DSNalogCarinjenje dataset, and also offers a lookup in NalogSS and an update of
' BrojJCI alone. Each method opens its own connection from ConnString, so the methods share no
' state and need no call order. The writes run inside a transaction that is rolled back when any
' step fails. A dataset filled by UcitajNalog can be edited and handed to SnimiNalog, which saves
' the header first, takes back the NalogID the procedure assigns, and stamps it on each item row
' before saving that row.
Imports System.Data.SqlClient
Imports Logistic.General


Public Class clsNalogData


    ''' <summary>
    ''' Fills the header table and then the item table of a new dataset for one NalogID. The adapter
    ''' opens and closes the connection itself during Fill, so there is no explicit Open here.
    ''' </summary>
    Public Function UcitajNalog(NalogID As String, sortiraj As Boolean) As DSNalogCarinjenje


        Dim cn As New SqlConnection(ConnString)
        Dim cm As New SqlCommand
        Dim da As New SqlDataAdapter
        Dim ds As New DSNalogCarinjenje

        cm.Connection = cn

        Try


            cm.CommandText = "SELECT * FROM NalogCarinjenje WHERE NalogID = @NalogID"
            cm.Parameters.Clear()
            cm.Parameters.Add("@NalogID", SqlDbType.VarChar).Value = NalogID
            da.SelectCommand = cm
            da.Fill(ds.NalogCarinjenje)
            ' A header with Sortirano set forces ordered items whatever the caller passed. For
            ' example, a call with sortiraj False for a header whose Sortirano is True still
            ' returns its items ordered by BrojFakture, then RBFaktura. If no header row matches,
            ' row 0 does not exist and the resulting error is rethrown below.
            If ds.NalogCarinjenje(0).Sortirano Then sortiraj = True

            If sortiraj Then
                cm.CommandText = "SELECT * FROM NalogCarinjenjeStavka WHERE NalogID = @NalogID Order By BrojFakture,RBFaktura"
            Else
                cm.CommandText = "SELECT * FROM NalogCarinjenjeStavka WHERE NalogID = @NalogID"
            End If
            da.SelectCommand = cm
            da.Fill(ds.NalogCarinjenjeStavka)

            Return ds

        Catch ex As Exception
            ' The caller receives a new Exception with the original message and the original inner
            ' exception.
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            cn.Close()
            cn.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Expects exactly the header in row 0 of NalogCarinjenje. Everything it saves for the header
    ''' and items commits or rolls back together.
    ''' </summary>
    Public Sub SnimiNalog(objDSNalog As DSNalogCarinjenje)


        Dim cn As New SqlConnection(ConnString)
        Dim cm As New SqlCommand

        cm.CommandType = CommandType.StoredProcedure
        cm.CommandText = "usp_SnimiNalogCarinjenje"

        Dim tr As SqlTransaction

        Try
            cn.Open()
            cm.Connection = cn
            ' The transaction is attached to the command only after the parameters are built, and
            ' before the first execute.
            tr = cn.BeginTransaction()

            cm.Parameters.Clear()
            ' InputOutput with size 14 lets the stored procedure write an assigned NalogID back
            ' into this parameter.
            Dim param As SqlParameter = cm.Parameters.Add("@NalogID", SqlDbType.VarChar, 14)
            param.Direction = ParameterDirection.InputOutput
            param.Value = objDSNalog.NalogCarinjenje(0).NalogID
            cm.Parameters.Add("@VrstaNalogaID", SqlDbType.Int).Value = objDSNalog.NalogCarinjenje(0).VrstaNalogaID
            cm.Parameters.Add("@VrstaPoslaID", SqlDbType.Int).Value = objDSNalog.NalogCarinjenje(0).VrstaPoslaID
            cm.Parameters.Add("@NazivFirme", SqlDbType.NVarChar).Value = objDSNalog.NalogCarinjenje(0).NazivFirme
            cm.Parameters.Add("@AdresaFirme", SqlDbType.NVarChar).Value = objDSNalog.NalogCarinjenje(0).AdresaFirme
            cm.Parameters.Add("@PIB", SqlDbType.NVarChar).Value = objDSNalog.NalogCarinjenje(0).PIB
            cm.Parameters.Add("@Datum", SqlDbType.DateTime).Value = objDSNalog.NalogCarinjenje(0).Datum
            cm.Parameters.Add("@OrgJed", SqlDbType.VarChar).Value = objDSNalog.NalogCarinjenje(0).OrgJed
            cm.Parameters.Add("@Pozicija", SqlDbType.NVarChar).Value = objDSNalog.NalogCarinjenje(0).Pozicija
            cm.Parameters.Add("@TipNaloga", SqlDbType.Int).Value = objDSNalog.NalogCarinjenje(0).TipNaloga
            cm.Parameters.Add("@Status", SqlDbType.Int).Value = objDSNalog.NalogCarinjenje(0).Status
            cm.Parameters.Add("@Valuta", SqlDbType.VarChar).Value = objDSNalog.NalogCarinjenje(0).Valuta
            cm.Parameters.Add("@BrojJCI", SqlDbType.VarChar).Value = objDSNalog.NalogCarinjenje(0).BrojJCI
            cm.Parameters.Add("@Napomena", SqlDbType.NVarChar).Value = objDSNalog.NalogCarinjenje(0).Napomena
            cm.Parameters.Add("@Paritet", SqlDbType.NVarChar).Value = objDSNalog.NalogCarinjenje(0).Paritet
            cm.Parameters.Add("@MestoPariteta", SqlDbType.NVarChar).Value = objDSNalog.NalogCarinjenje(0).MestoPariteta
            cm.Parameters.Add("@MetodVrednovanja", SqlDbType.NVarChar).Value = objDSNalog.NalogCarinjenje(0).MetodVrednovanja
            cm.Parameters.Add("@NamenaUvoza", SqlDbType.NVarChar).Value = objDSNalog.NalogCarinjenje(0).NamenaUvoza
            cm.Parameters.Add("@Kontrolnik", SqlDbType.NVarChar).Value = objDSNalog.NalogCarinjenje(0).Kontrolnik
            cm.Parameters.Add("@Sortirano", SqlDbType.Bit).Value = objDSNalog.NalogCarinjenje(0).Sortirano

            cm.Transaction = tr

            cm.ExecuteNonQuery()

            ' An empty NalogID marks a new header. The value the procedure returned is copied into
            ' the dataset, so the caller's header row holds the new key after the save.
            If objDSNalog.NalogCarinjenje(0).NalogID = "" Then
                objDSNalog.NalogCarinjenje(0).NalogID = CType(cm.Parameters("@NalogID").Value, String)
            End If

            '------------------------------- NalogCarinjenjeStavka --------------------------------------
            For Each objNalogCarinjenjeStavkaRow As DSNalogCarinjenje.NalogCarinjenjeStavkaRow In objDSNalog.NalogCarinjenjeStavka

                ' The loop stops at the first row in table order whose RedniBroj exceeds 50, and
                ' it skips that row and every row after it. For example, with rows numbered 1 to
                ' 60 in order, only 1 to 50 are saved and the transaction still commits.
                If DemoVerzija AndAlso objNalogCarinjenjeStavkaRow.RedniBroj > 50 Then Exit For

                With objNalogCarinjenjeStavkaRow
                    ' The same command object is reused. CommandType stays StoredProcedure, and
                    ' the parameters are cleared on each pass so that no header parameters carry
                    ' over.
                    cm.CommandText = "usp_SnimiNalogCarinjenjeStavka"
                    ' Each item row is rewritten to the header's key, which may have just been
                    ' assigned above. This changes the caller's dataset as well.
                    .NalogID = objDSNalog.NalogCarinjenje(0).NalogID
                    cm.Parameters.Clear()
                    cm.Parameters.Add("@NalogID", SqlDbType.VarChar).Value = .NalogID
                    cm.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = .RedniBroj
                    cm.Parameters.Add("@BrojFakture", SqlDbType.NVarChar).Value = .BrojFakture
                    cm.Parameters.Add("@RBFaktura", SqlDbType.Int).Value = .RBFaktura
                    cm.Parameters.Add("@TovarniList", SqlDbType.NVarChar).Value = .TovarniList
                    cm.Parameters.Add("@SifraRobe", SqlDbType.NVarChar).Value = .SifraRobe
                    cm.Parameters.Add("@NazivRobe", SqlDbType.NVarChar).Value = .NazivRobe
                    cm.Parameters.Add("@TarifnaOznaka", SqlDbType.VarChar).Value = .TarifnaOznaka
                    cm.Parameters.Add("@ZemljaPorekla", SqlDbType.NVarChar).Value = .ZemljaPorekla
                    cm.Parameters.Add("@JM", SqlDbType.NVarChar).Value = .JM
                    cm.Parameters.Add("@Kolicina", SqlDbType.Decimal).Value = .Kolicina
                    cm.Parameters.Add("@Tezina", SqlDbType.Decimal).Value = .Tezina
                    cm.Parameters.Add("@Cena", SqlDbType.Decimal).Value = .Cena
                    cm.Parameters.Add("@Isprave", SqlDbType.NVarChar).Value = .Isprave
                    cm.Parameters.Add("@EUR", SqlDbType.Bit).Value = .EUR
                    ' A null TarifnaOznakaK is sent as an empty string rather than as a database
                    ' null.
                    cm.Parameters.Add("@TarifnaOznakaK", SqlDbType.VarChar).Value = If(.IsTarifnaOznakaKNull(), "", .TarifnaOznakaK)
                    cm.Parameters.Add("@BrutoTezina", SqlDbType.Decimal).Value = .BrutoTezina
                    cm.Parameters.Add("@PrethIsprava", SqlDbType.VarChar).Value = .PrethIsprava

                    cm.ExecuteNonQuery()
                End With
            Next

            tr.Commit()

        Catch ex As Exception
            ' tr stays Nothing when opening the connection or starting the transaction fails, so
            ' there is nothing to roll back in that case.
            If tr IsNot Nothing Then tr.Rollback()
            Throw New Exception(ex.Message)
        Finally
            cm.Dispose()
            cn.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Deletes the header row with a plain SQL statement, not a stored procedure, inside its own
    ''' transaction.
    ''' </summary>
    Public Sub ObrisiNalog(NalogID As String)

        Dim cn As New SqlConnection(ConnString)
        Dim cm As New SqlCommand
        Dim tr As SqlTransaction

        Try
            cm.CommandText = "DELETE NalogCarinjenje WHERE NalogID=@NalogID"
            cm.Parameters.Clear()
            cm.Parameters.Add("@NalogID", SqlDbType.VarChar).Value = NalogID

            cn.Open()
            cm.Connection = cn
            tr = cn.BeginTransaction()
            cm.Transaction = tr

            cm.ExecuteNonQuery()
            tr.Commit()

        Catch ex As Exception
            If tr IsNot Nothing Then tr.Rollback()
            ' Unlike the other methods, this message also names the exception's Source.
            Throw New Exception(ex.Message & ", " & ex.Source, ex.InnerException)
        Finally
            cm.Dispose()
            cn.Close()
            cn.Dispose()
        End Try


    End Sub

    ''' <summary>
    ''' Removes one item, identified by the pair of NalogID and RedniBroj, through a stored
    ''' procedure in a single transaction.
    ''' </summary>
    Public Sub ObrisiStavkuNaloga(NalogID As String, RedniBroj As Integer)

        Dim cn As New SqlConnection(ConnString)
        Dim cm As New SqlCommand

        cm.CommandType = CommandType.StoredProcedure
        cm.CommandText = "usp_ObrisiNalogCarinjenjeStavka"

        Dim tr As SqlTransaction

        Try
            cn.Open()
            cm.Connection = cn
            tr = cn.BeginTransaction()

            cm.Parameters.Clear()
            cm.Parameters.Add("@NalogID", SqlDbType.VarChar).Value = NalogID
            cm.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = RedniBroj

            cm.Transaction = tr

            cm.ExecuteNonQuery()

            tr.Commit()

        Catch ex As Exception
            If tr IsNot Nothing Then tr.Rollback()
            Throw New Exception(ex.Message)
        Finally
            cm.Dispose()
            cn.Close()
        End Try


    End Sub

    ''' <summary>
    ''' Returns BrojNaloga for a BrojSpecifikacije. A stored null comes back as an empty string
    ''' through ISNULL. When no row matches, ExecuteScalar returns Nothing, so the function returns
    ''' Nothing.
    ''' </summary>
    Public Function DajBrojNalogaSS(BrojSpecifikacije As String) As String

        Dim cn As New SqlConnection(ConnString)
        Dim cm As New SqlCommand
        cm.CommandText = "SELECT ISNULL(BrojNaloga,'') FROM NalogSS WHERE BrojSpecifikacije=@BrojSpecifikacije"
        cm.Parameters.Clear()
        cm.Parameters.Add("@BrojSpecifikacije", SqlDbType.VarChar).Value = BrojSpecifikacije
        cm.Connection = cn
        ' The connection opens before the Try, so a failure to open reaches the caller as the
        ' original exception, without the rewrap.
        cn.Open()

        Try
            Return CType(cm.ExecuteScalar, String)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            cm.Dispose()
            cn.Close()
            cn.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Updates only BrojJCI for an existing NalogID through a stored procedure, leaving the rest of
    ''' the header and the items untouched.
    ''' </summary>
    Public Sub SnimiBrojJCI(NalogID As String, BrojJCI As String)

        Dim cn As New SqlConnection(ConnString)
        Dim cm As New SqlCommand

        cm.CommandType = CommandType.StoredProcedure
        cm.CommandText = "usp_SnimiNalogCarinjenjeBrojJCI"

        Dim tr As SqlTransaction

        Try
            cn.Open()
            cm.Connection = cn
            tr = cn.BeginTransaction()

            cm.Parameters.Clear()
            cm.Parameters.Add("@NalogID", SqlDbType.VarChar).Value = NalogID
            cm.Parameters.Add("@BrojJCI", SqlDbType.VarChar).Value = BrojJCI

            cm.Transaction = tr
            cm.ExecuteNonQuery()
            tr.Commit()

        Catch ex As Exception

            If tr IsNot Nothing Then tr.Rollback()
            Throw New Exception(ex.Message)

        Finally
            cm.Dispose()
            cn.Close()
        End Try

    End Sub
End Class
