' Data-access routines that exchange customs orders, summary declarations, order recipients and
' contracts with the ERP side of the program, all through SQL Server using the shared connection
' string. Each public member opens its own connection, so no state passes between calls. Writes
' run inside one local transaction that is committed at the end or rolled back before the error is
' rethrown. ERPStatus acts as a hand-off flag: ObeleziSazetuZaERP sets a summary declaration to 1,
' PotvrdiSlanjeSazete to 2, the order lists read rows at 1, and SnimiNalog stores 3. Saving an
' order or contract replaces all of its child rows rather than merging them.
Imports System.Data.SqlClient
Imports Logistic.General
Imports Logistic.Documents

Partial Public Class clsERPData

  ''' <summary>
  ''' Sets ERPStatus to 2 on every SazetaDeklaracija row with the given document number, usually
  ''' after ObeleziSazetuZaERP has set it to 1. A number that matches no row changes nothing and
  ''' raises no error.
  ''' </summary>
  Public Sub PotvrdiSlanjeSazete(ByVal BrojDokumenta As String)
    Dim con As New SqlConnection(GeneralFunctions.ConnString)
    Dim cmd As New SqlCommand
    Dim tran As SqlTransaction
    Try
      cmd.Connection = con
      con.Open()
      tran = con.BeginTransaction
      cmd.Transaction = tran
      cmd.CommandType = CommandType.Text
      cmd.CommandText = "UPDATE SazetaDeklaracija SET ERPStatus = 2 WHERE BrojDokumenta=@BrojDokumenta"
      cmd.Parameters.Clear()
      cmd.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDokumenta
      cmd.ExecuteNonQuery()
      tran.Commit()
    Catch ex As Exception
      ' tran is still Nothing if Open or BeginTransaction failed, so the rollback is skipped in
      ' that case. The new exception joins the original message and source with a comma, and
      ' passes on the original's inner exception.
      If tran IsNot Nothing Then tran.Rollback()
      Throw New Exception(ex.Message + ", " + ex.Source, ex.InnerException)
    Finally
      cmd.Dispose()
      con.Close()
      con.Dispose()
    End Try
  End Sub


  ''' <summary>
  ''' Sets ERPStatus to 1 for the given document number, the value the ERP-facing queries in this
  ''' class filter on. It uses the same transaction and error path as PotvrdiSlanjeSazete.
  ''' </summary>
  Public Sub ObeleziSazetuZaERP(ByVal BrojDokumenta As String)
    Dim con As New SqlConnection(GeneralFunctions.ConnString)
    Dim cmd As New SqlCommand
    Dim tran As SqlTransaction
    Try
      cmd.Connection = con
      con.Open()
      tran = con.BeginTransaction
      cmd.Transaction = tran
      cmd.CommandType = CommandType.Text
      cmd.CommandText = "UPDATE SazetaDeklaracija SET ERPStatus = 1 WHERE BrojDokumenta=@BrojDokumenta"
      cmd.Parameters.Clear()
      cmd.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDokumenta
      cmd.ExecuteNonQuery()
      tran.Commit()
    Catch ex As Exception
      If tran IsNot Nothing Then tran.Rollback()
      Throw New Exception(ex.Message + ", " + ex.Source, ex.InnerException)
    Finally
      cmd.Dispose()
      con.Close()
      con.Dispose()
    End Try
  End Sub

  ''' <summary>
  ''' Returns every row of vNalogCarinjenje with ERPStatus 1 and TipNaloga 1 in a new DSNalozi. The
  ''' connection is never opened here; SqlDataAdapter.Fill opens a closed connection for the fill
  ''' and closes it again.
  ''' </summary>
  Public Function DajListuNalogaERP() As DSNalozi
    Dim con As New SqlConnection(GeneralFunctions.ConnString)
    Dim cmd As New SqlCommand
    Dim da As New SqlDataAdapter
    Dim ds As New DSNalozi
    Try
      cmd.Connection = con
      cmd.CommandText = "SELECT * FROM vNalogCarinjenje WHERE ERPStatus = 1 AND TipNaloga = 1"
      da.SelectCommand = cmd
      da.Fill(ds.vNalogCarinjenje)
      Return ds
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' The work is done by the stored procedure usp_PotvrdiSlanjeNaloga, called with the order ID
  ''' inside a transaction. What the procedure changes is defined in the database.
  ''' </summary>
  Public Sub PotvrdiSlanjeNaloga(ByVal NalogID As String)
    Dim con As New SqlConnection(GeneralFunctions.ConnString)
    Dim cmd As New SqlCommand
    Dim tran As SqlTransaction
    Try
      cmd.CommandType = CommandType.StoredProcedure
      cmd.CommandText = "usp_PotvrdiSlanjeNaloga"
      cmd.Connection = con

      con.Open()
      tran = con.BeginTransaction
      cmd.Transaction = tran

      cmd.Parameters.Clear()
      cmd.Parameters.Add("@NalogID", SqlDbType.VarChar).Value = NalogID
      cmd.ExecuteNonQuery()
      tran.Commit()
    Catch ex As Exception
      If tran IsNot Nothing Then tran.Rollback()
      Throw New Exception(ex.Message + ", " + ex.Source, ex.InnerException)
    Finally
      cmd.Dispose()
      con.Close()
      con.Dispose()
    End Try
  End Sub

  ''' <summary>
  ''' Builds one order as XML: the header, its items and its ERP recipients are loaded into a
  ''' DSNalogCarinjenjeERP and serialized with GetXml.
  ''' </summary>
  Public Function DajNalog(ByVal NalogID As String) As String
    Dim con As New SqlConnection(GeneralFunctions.ConnString)
    Dim cmd As New SqlCommand
    Dim da As New SqlDataAdapter
    Dim ds As New DSNalogCarinjenjeERP
    cmd.Connection = con

    Try
      cmd.CommandText = "SELECT * FROM NalogCarinjenje WHERE NalogID = @NalogID"
      cmd.Parameters.Clear()
      cmd.Parameters.Add("@NalogID", SqlDbType.VarChar).Value = NalogID
      da.SelectCommand = cmd
      da.Fill(ds.NalogCarinjenje)

      ' The @NalogID parameter added above stays on the command, so the same ID filters all three
      ' queries. Items come sorted by invoice number and then by position within the invoice.
      cmd.CommandText = "SELECT * FROM NalogCarinjenjeStavka WHERE NalogID = @NalogID ORDER BY BrojFakture,RBFaktura"
      da.SelectCommand = cmd
      da.Fill(ds.NalogCarinjenjeStavka)

      cmd.CommandText = "SELECT * FROM ERPNalogPrimalac WHERE NalogID = @NalogID"
      da.SelectCommand = cmd
      da.Fill(ds.ERPNalogPrimalac)

      ' Fill opens and closes the connection for each query, so the Finally block only has to
      ' release it.
      Return ds.GetXml
    Catch ex As Exception
      Throw New Exception(ex.Message, ex.InnerException)
    Finally
      con.Close()
      con.Dispose()
    End Try
  End Function

  ''' <summary>
  ''' Saves an order and replaces its items in one transaction. Only the first NalogCarinjenje row
  ''' is read, so the DataSet must hold at least one header row. The header is saved first because
  ''' the items need the order ID it may generate.
  ''' </summary>
  Public Sub SnimiNalog(ByVal objDSNalog As DSNalogCarinjenjeERP)
    Dim con As New SqlConnection(GeneralFunctions.ConnString)
    Dim cmd As New SqlCommand
    Dim param As SqlParameter
    cmd.CommandType = CommandType.StoredProcedure
    cmd.CommandText = "usp_SnimiNalogCarinjenje"
    Dim tran As SqlTransaction
    Try
      con.Open()
      cmd.Connection = con
      tran = con.BeginTransaction
      cmd.Parameters.Clear()

      ' InputOutput with size 14, so usp_SnimiNalogCarinjenje can return an ID through this
      ' parameter when a new order is saved.
      param = cmd.Parameters.Add("@NalogID", SqlDbType.VarChar, 14)
      param.Direction = ParameterDirection.InputOutput
      param.Value = objDSNalog.NalogCarinjenje(0).NalogID
      cmd.Parameters.Add("@VrstaNalogaID", SqlDbType.Int).Value = objDSNalog.NalogCarinjenje(0).VrstaNalogaID
      cmd.Parameters.Add("@VrstaPoslaID", SqlDbType.Int).Value = objDSNalog.NalogCarinjenje(0).VrstaPoslaID
      cmd.Parameters.Add("@NazivFirme", SqlDbType.NVarChar).Value = objDSNalog.NalogCarinjenje(0).NazivFirme
      cmd.Parameters.Add("@AdresaFirme", SqlDbType.NVarChar).Value = objDSNalog.NalogCarinjenje(0).AdresaFirme
      cmd.Parameters.Add("@PIB", SqlDbType.NVarChar).Value = objDSNalog.NalogCarinjenje(0).PIB
      cmd.Parameters.Add("@Datum", SqlDbType.DateTime).Value = objDSNalog.NalogCarinjenje(0).Datum
      cmd.Parameters.Add("@OrgJed", SqlDbType.VarChar).Value = objDSNalog.NalogCarinjenje(0).OrgJed
      cmd.Parameters.Add("@Pozicija", SqlDbType.NVarChar).Value = objDSNalog.NalogCarinjenje(0).Pozicija
      cmd.Parameters.Add("@TipNaloga", SqlDbType.Int).Value = objDSNalog.NalogCarinjenje(0).TipNaloga
      cmd.Parameters.Add("@Status", SqlDbType.Int).Value = objDSNalog.NalogCarinjenje(0).Status
      cmd.Parameters.Add("@Valuta", SqlDbType.VarChar).Value = objDSNalog.NalogCarinjenje(0).Valuta
      cmd.Parameters.Add("@BrojJCI", SqlDbType.VarChar).Value = objDSNalog.NalogCarinjenje(0).BrojJCI
      cmd.Parameters.Add("@Napomena", SqlDbType.NVarChar).Value = objDSNalog.NalogCarinjenje(0).Napomena
      cmd.Parameters.Add("@Paritet", SqlDbType.NVarChar).Value = objDSNalog.NalogCarinjenje(0).Paritet
      cmd.Parameters.Add("@MestoPariteta", SqlDbType.NVarChar).Value = objDSNalog.NalogCarinjenje(0).MestoPariteta
      cmd.Parameters.Add("@MetodVrednovanja", SqlDbType.NVarChar).Value = objDSNalog.NalogCarinjenje(0).MetodVrednovanja
      cmd.Parameters.Add("@NamenaUvoza", SqlDbType.NVarChar).Value = objDSNalog.NalogCarinjenje(0).NamenaUvoza
      cmd.Parameters.Add("@Kontrolnik", SqlDbType.NVarChar).Value = objDSNalog.NalogCarinjenje(0).Kontrolnik
      ' Every save through this path writes ERPStatus 3, whatever value the row holds.
      cmd.Parameters.Add("@ERPStatus", SqlDbType.Int).Value = 3
      cmd.Transaction = tran
      cmd.ExecuteNonQuery()

      ' An empty NalogID marks a new order. The ID from the procedure's output is then written
      ' back into the caller's row, so the item rows below and the caller both see it. For
      ' example, a header sent with NalogID "" comes back carrying the generated ID.
      If objDSNalog.NalogCarinjenje(0).NalogID = "" Then
        objDSNalog.NalogCarinjenje(0).NalogID = CStr(cmd.Parameters("@NalogID").Value)
      End If

      cmd.CommandType = CommandType.Text
      ' All stored items for the order are deleted before the rows in the DataSet are inserted
      ' again. Items removed on the client therefore disappear, and an empty item table leaves the
      ' order with no items.
      cmd.CommandText = "DELETE NalogCarinjenjeStavka WHERE NalogID = @NalogID"
      cmd.Parameters.Clear()
      cmd.Parameters.Add("@NalogID", SqlDbType.VarChar).Value = objDSNalog.NalogCarinjenje(0).NalogID
      cmd.ExecuteNonQuery()

      For Each stavka As DSNalogCarinjenjeERP.NalogCarinjenjeStavkaRow In objDSNalog.NalogCarinjenjeStavka
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "usp_SnimiNalogCarinjenjeStavka"
        ' Each item row is given the header's ID before it is inserted. This also changes the
        ' caller's DataSet, so the items stay linked to a newly generated order.
        stavka.NalogID = objDSNalog.NalogCarinjenje(0).NalogID

        cmd.Parameters.Clear()
        cmd.Parameters.Add("@NalogID", SqlDbType.VarChar).Value = stavka.NalogID
        cmd.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = stavka.RedniBroj
        cmd.Parameters.Add("@BrojFakture", SqlDbType.NVarChar).Value = stavka.BrojFakture
        cmd.Parameters.Add("@RBFaktura", SqlDbType.Int).Value = stavka.RBFaktura
        cmd.Parameters.Add("@TovarniList", SqlDbType.NVarChar).Value = stavka.TovarniList
        cmd.Parameters.Add("@SifraRobe", SqlDbType.NVarChar).Value = stavka.SifraRobe
        cmd.Parameters.Add("@NazivRobe", SqlDbType.NVarChar).Value = stavka.NazivRobe
        cmd.Parameters.Add("@TarifnaOznaka", SqlDbType.VarChar).Value = stavka.TarifnaOznaka
        cmd.Parameters.Add("@ZemljaPorekla", SqlDbType.NVarChar).Value = stavka.ZemljaPorekla
        cmd.Parameters.Add("@JM", SqlDbType.NVarChar).Value = stavka.JM
        cmd.Parameters.Add("@Kolicina", SqlDbType.Decimal).Value = stavka.Kolicina
        cmd.Parameters.Add("@Tezina", SqlDbType.Decimal).Value = stavka.Tezina
        cmd.Parameters.Add("@Cena", SqlDbType.Decimal).Value = stavka.Cena
        cmd.Parameters.Add("@Isprave", SqlDbType.NVarChar).Value = stavka.Isprave
        cmd.Parameters.Add("@EUR", SqlDbType.Bit).Value = stavka.EUR
        cmd.Parameters.Add("@PrethIsprava", SqlDbType.VarChar).Value = stavka.PrethIsprava
        cmd.Parameters.Add("@BrutoTezina", SqlDbType.Decimal).Value = stavka.BrutoTezina
        cmd.ExecuteNonQuery()
      Next

      ' The header and all items are committed together. If any item insert fails, the rollback in
      ' the Catch block also undoes the header save and the delete.
      tran.Commit()

    Catch ex As Exception
      If tran IsNot Nothing Then tran.Rollback()
      Throw New Exception(ex.Message)
    Finally
      cmd.Dispose()
      con.Close()
    End Try
  End Sub


  ''' <summary>
  ''' Calls usp_SnimiPrimaocaNalog in its own transaction to store the organizational unit as a
  ''' recipient of the order.
  ''' </summary>
  Public Sub SnimiPrimaocaZaNalog(ByVal NalogID As String, ByVal OrgJedID As String)
    Dim con As New SqlConnection(GeneralFunctions.ConnString)
    Dim cmd As New SqlCommand
    Dim tran As SqlTransaction
    Try
      con.Open()
      cmd.Connection = con
      cmd.CommandType = CommandType.StoredProcedure
      tran = con.BeginTransaction
      cmd.Transaction = tran
      cmd.CommandText = "usp_SnimiPrimaocaNalog"
      cmd.Parameters.Clear()
      cmd.Parameters.Add("@OrgJedID", SqlDbType.VarChar).Value = OrgJedID
      cmd.Parameters.Add("@NalogID", SqlDbType.VarChar).Value = NalogID
      cmd.ExecuteNonQuery()
      tran.Commit()
    Catch ex As Exception
      If tran IsNot Nothing Then tran.Rollback()
      Throw New Exception(ex.Message)
    Finally
      con.Close()
    End Try

  End Sub

  ''' <summary>
  ''' Loads the recipient rows from vERPPrimalacNalog for one document number into the vERPPrimalac
  ''' table of a new DSERPPrimalac. Fill manages the connection itself.
  ''' </summary>
  Public Function UcitajPrimaoceZaNalog(ByVal BrojDokumenta As String) As DSERPPrimalac
    Dim con As New SqlConnection(GeneralFunctions.ConnString)
    Dim cmd As New SqlCommand
    Dim da As New SqlDataAdapter
    Dim ds As New DSERPPrimalac
    Try
      cmd.Connection = con
      cmd.CommandText = "SELECT * FROM vERPPrimalacNalog WHERE BrojDokumenta=@BrojDokumenta"
      cmd.Parameters.Clear()
      cmd.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDokumenta
      da.SelectCommand = cmd
      da.Fill(ds.vERPPrimalac)
      Return ds
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Saves one contract from the first Ugovor row, then deletes and rebuilds its four child tables,
  ''' all in one transaction.
  ''' </summary>
  Public Function SnimiUgovor(objDSUgovorERP As DSUgovorERP)
    Dim con As New SqlConnection(GeneralFunctions.ConnString)
    Dim cmd As New SqlCommand
    cmd.CommandType = CommandType.StoredProcedure
    Dim tran As SqlTransaction
    Try
      con.Open()
      cmd.Connection = con
      tran = con.BeginTransaction
      cmd.Transaction = tran

      cmd.CommandText = "usp_SnimiUgovor"
      cmd.Parameters.Clear()
      cmd.Parameters.Add("@UgovorID", SqlDbType.BigInt).Value = objDSUgovorERP.Ugovor(0).UgovorID
      cmd.Parameters.Add("@BrojUgovora", SqlDbType.VarChar).Value = objDSUgovorERP.Ugovor(0).BrojUgovora
      cmd.Parameters.Add("@DelvBr", SqlDbType.NVarChar).Value = objDSUgovorERP.Ugovor(0).DelvBr
      cmd.Parameters.Add("@PIB", SqlDbType.VarChar).Value = objDSUgovorERP.Ugovor(0).PIB
      cmd.Parameters.Add("@KomintentNaziv", SqlDbType.NVarChar).Value = objDSUgovorERP.Ugovor(0).KomintentNaziv
      cmd.Parameters.Add("@KomintentAdresa", SqlDbType.NVarChar).Value = objDSUgovorERP.Ugovor(0).KomintentAdresa
      cmd.Parameters.Add("@KomintentMesto", SqlDbType.NVarChar).Value = objDSUgovorERP.Ugovor(0).KomintentMesto
      cmd.Parameters.Add("@TipUgovoraID", SqlDbType.Int).Value = objDSUgovorERP.Ugovor(0).TipUgovoraID
      cmd.Parameters.Add("@TipNaziv", SqlDbType.NVarChar).Value = objDSUgovorERP.Ugovor(0).TipNaziv
      cmd.Parameters.Add("@DatumPotpisivanja", SqlDbType.DateTime).Value = objDSUgovorERP.Ugovor(0).DatumPotpisivanja
      cmd.Parameters.Add("@RokUsluga", SqlDbType.Int).Value = objDSUgovorERP.Ugovor(0).RokUsluga
      cmd.Parameters.Add("@RokCarina", SqlDbType.Int).Value = objDSUgovorERP.Ugovor(0).RokCarina
      cmd.Parameters.Add("@StatusID", SqlDbType.Int).Value = objDSUgovorERP.Ugovor(0).StatusID

      cmd.Parameters.Add("@RokFinansiranja", SqlDbType.Int).Value = objDSUgovorERP.Ugovor(0).RokFinansiranja
      cmd.Parameters.Add("@IznosFinansiranja", SqlDbType.Decimal).Value = objDSUgovorERP.Ugovor(0).IznosFinansiranja
      cmd.Parameters.Add("@NacinPlacanjaID", SqlDbType.VarChar).Value = objDSUgovorERP.Ugovor(0).NacinPlacanjaID
      cmd.Parameters.Add("@NacinPlacanjaNaziv", SqlDbType.NVarChar).Value = objDSUgovorERP.Ugovor(0).NacinPlacanjaNaziv
      cmd.Parameters.Add("@DepSredstva", SqlDbType.Bit).Value = objDSUgovorERP.Ugovor(0).DepSredstva

      cmd.Parameters.Add("@RBAneks", SqlDbType.Int).Value = objDSUgovorERP.Ugovor(0).RBAneks
      ' The validity date and annex ID are added only when set. A null value leaves the parameter
      ' off, so the procedure receives no value for it.
      If Not objDSUgovorERP.Ugovor(0).IsDatumVazenjaNull Then cmd.Parameters.Add("@DatumVazenja", SqlDbType.DateTime).Value = objDSUgovorERP.Ugovor(0).DatumVazenja
      If Not objDSUgovorERP.Ugovor(0).IsAneksUgovoraIDNull Then cmd.Parameters.Add("@AneksUgovoraID", SqlDbType.BigInt).Value = objDSUgovorERP.Ugovor(0).AneksUgovoraID

      cmd.Parameters.Add("@OrgJedID", SqlDbType.VarChar).Value = objDSUgovorERP.Ugovor(0).OrgJedID
      cmd.Parameters.Add("@OrgJedNaziv", SqlDbType.NVarChar).Value = objDSUgovorERP.Ugovor(0).OrgJedNaziv
      cmd.Parameters.Add("@Granicni", SqlDbType.VarChar).Value = objDSUgovorERP.Ugovor(0).Granicni

      cmd.ExecuteNonQuery()


      'BRISANJE STAVKI UGOVORA
      cmd.CommandType = CommandType.Text
      ' The UgovorID parameter is added once and reused by all four DELETE statements. The child
      ' tables are cleared no matter which branch follows.
      cmd.Parameters.Clear()
      cmd.Parameters.Add("@UgovorID", SqlDbType.BigInt).Value = objDSUgovorERP.Ugovor(0).UgovorID
      cmd.CommandText = "DELETE Ugovor_OrgJed WHERE UgovorID=@UgovorID"
      cmd.ExecuteNonQuery()
      cmd.CommandText = "DELETE Ugovor_VrstaUsluge WHERE UgovorID=@UgovorID"
      cmd.ExecuteNonQuery()
      cmd.CommandText = "DELETE UgovorCene WHERE UgovorID=@UgovorID"
      cmd.ExecuteNonQuery()
      cmd.CommandText = "DELETE UgovorenaKamata WHERE UgovorID=@UgovorID"
      cmd.ExecuteNonQuery()

      ' Child rows are written again only when Granicni is "G". For any other value, such as "N",
      ' the deletes above still run, so the contract is saved with no prices, units, service types
      ' or interest rows.
      If objDSUgovorERP.Ugovor(0).Granicni = "G" Then

        cmd.CommandType = CommandType.StoredProcedure

        'SNIMANJE CENA UGOVORA
        For Each cenaugovora As DSUgovorERP.UgovorCeneRow In objDSUgovorERP.UgovorCene
          ' Each child insert takes UgovorID from its own row, not from the header row. The child
          ' rows must therefore already carry the contract's ID.
          cmd.CommandText = "usp_InsertUgovorCene"
          cmd.Parameters.Clear()
          cmd.Parameters.Add("@UgovorID", SqlDbType.BigInt).Value = cenaugovora.UgovorID
          cmd.Parameters.Add("@SifraUsluge", SqlDbType.VarChar).Value = cenaugovora.SifraUsluge
          cmd.Parameters.Add("@NazivUsluge", SqlDbType.NVarChar).Value = cenaugovora.NazivUsluge
          cmd.Parameters.Add("@Iznos", SqlDbType.Decimal).Value = cenaugovora.Iznos
          cmd.ExecuteNonQuery()
        Next

        'SNIMANJE ORGANIZACIONIH JEDINICA UGOVORA
        For Each orgjedugovora As DSUgovorERP.Ugovor_OrgJedRow In objDSUgovorERP.Ugovor_OrgJed
          cmd.CommandText = "usp_InsertUgovorOrgJed"
          cmd.Parameters.Clear()
          cmd.Parameters.Add("@UgovorID", SqlDbType.BigInt).Value = orgjedugovora.UgovorID
          cmd.Parameters.Add("@OrgJedID", SqlDbType.VarChar).Value = orgjedugovora.OrgJedID
          cmd.Parameters.Add("@NazivOrgJed", SqlDbType.NVarChar).Value = orgjedugovora.NazivOrgJed
          ' The unit's place is always sent as an empty string; the row's own data is not used for
          ' it.
          cmd.Parameters.Add("@MestoOrgJed", SqlDbType.NVarChar).Value = ""
          cmd.Parameters.Add("@NosilacPosla", SqlDbType.Bit).Value = orgjedugovora.NosilacPosla
          cmd.ExecuteNonQuery()
        Next

        'upisuje vrste usluge
        For Each vrsta As DSUgovorERP.Ugovor_VrstaUslugeRow In objDSUgovorERP.Ugovor_VrstaUsluge
          cmd.CommandText = "usp_InsertUgovor_VrstaUsluge"
          cmd.Parameters.Clear()
          cmd.Parameters.Add("@UgovorID", SqlDbType.BigInt).Value = vrsta.UgovorID
          cmd.Parameters.Add("@VrstaUslugeID", SqlDbType.VarChar).Value = vrsta.VrstaUslugeID
          cmd.Parameters.Add("@VrstaUslugeNaziv", SqlDbType.NVarChar).Value = vrsta.VrstaUslugeNaziv
          cmd.ExecuteNonQuery()
        Next

        'SNIMANJE UGOVORENE KAMATE
        For Each kamata As DSUgovorERP.UgovorenaKamataRow In objDSUgovorERP.UgovorenaKamata
          cmd.CommandText = "usp_InsertUgovorenaKamata"
          cmd.Parameters.Clear()
          cmd.Parameters.Add("@UgovorID", SqlDbType.BigInt).Value = kamata.UgovorID
          cmd.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = kamata.RedniBroj
          cmd.Parameters.Add("@OD", SqlDbType.Int).Value = kamata.OD
          ' The row property is _DO, with a leading underscore, while the procedure parameter is
          ' @DO.
          cmd.Parameters.Add("@DO", SqlDbType.Int).Value = kamata._DO
          cmd.Parameters.Add("@Iznos", SqlDbType.Decimal).Value = kamata.Iznos
          cmd.ExecuteNonQuery()
        Next

      End If

      ' The header, the deletes and every insert are committed as one unit. Any failure rolls them
      ' all back before the error is rethrown.
      tran.Commit()
    Catch ex As Exception
      If tran IsNot Nothing Then tran.Rollback()
      Throw New Exception(ex.Message)
    Finally
      cmd.Dispose()
      con.Close()
    End Try
  End Function

  ''' <summary>
  ''' Deletes a contract in one transaction: the four child tables first, then the Ugovor row
  ''' itself. The Integer ID is sent as a BigInt parameter.
  ''' </summary>
  Public Function ObrisiUgovor(UgovorID As Integer)
    Dim con As New SqlConnection(GeneralFunctions.ConnString)
    Dim cmd As New SqlCommand
    cmd.CommandType = CommandType.Text
    Dim tran As SqlTransaction
    Try
      con.Open()
      cmd.Connection = con
      tran = con.BeginTransaction
      cmd.Transaction = tran

      cmd.CommandType = CommandType.Text

      cmd.Parameters.Clear()
      ' One parameter serves all five DELETE statements, because only CommandText changes between
      ' them.
      cmd.Parameters.Add("@UgovorID", SqlDbType.BigInt).Value = UgovorID

      cmd.CommandText = "DELETE Ugovor_OrgJed WHERE UgovorID=@UgovorID"
      cmd.ExecuteNonQuery()
      cmd.CommandText = "DELETE Ugovor_VrstaUsluge WHERE UgovorID=@UgovorID"
      cmd.ExecuteNonQuery()
      cmd.CommandText = "DELETE UgovorCene WHERE UgovorID=@UgovorID"
      cmd.ExecuteNonQuery()
      cmd.CommandText = "DELETE UgovorenaKamata WHERE UgovorID=@UgovorID"
      cmd.ExecuteNonQuery()
      ' The parent row is removed last, after all rows that carry its UgovorID are gone. A missing
      ' ID deletes nothing and still commits.
      cmd.CommandText = "DELETE Ugovor WHERE UgovorID=@UgovorID"
      cmd.ExecuteNonQuery()

      tran.Commit()
    Catch ex As Exception
      If tran IsNot Nothing Then tran.Rollback()
      Throw New Exception(ex.Message)
    Finally
      cmd.Dispose()
      con.Close()
    End Try
  End Function

  ''' <summary>
  ''' Like DajListuNalogaERP, but reads vNalogSS and also keeps only rows whose OJKom equals the
  ''' given unit. Rows must have ERPStatus 1 and TipNaloga 1, and Fill opens and closes the
  ''' connection.
  ''' </summary>
  Public Function DajListuNalogaSSKomERP(ByVal OrgJedID As String) As DSNaloziSS
    Dim con As New SqlConnection(GeneralFunctions.ConnString)
    Dim cmd As New SqlCommand
    Dim da As New SqlDataAdapter
    Dim ds As New DSNaloziSS
    Try
      cmd.Connection = con
      cmd.CommandText = "SELECT * FROM vNalogSS WHERE OJKom=@OrgJedID AND ERPStatus = 1 AND TipNaloga = 1"
      cmd.Parameters.Clear()
      cmd.Parameters.Add("@OrgJedID", SqlDbType.VarChar).Value = OrgJedID
      da.SelectCommand = cmd
      da.Fill(ds.vNalogSS)
      Return ds
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
  End Function

End Class
