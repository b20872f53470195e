Imports System.Data.SqlClient
Imports Logistic.General

Public Class clsEPDNAPData

    ''' <summary>
    ''' Passes all seven arguments unchanged to the stored procedure usp_ObeleziZaEPDNAP and commits
    ''' once it returns; which rows and columns change is decided inside the procedure.
    ''' </summary>
    Public Sub ObeleziZaEPD(ByVal BrojDokumenta As String, ByVal VrstaDokumentaID As Integer, ByVal EPDStatus As Integer, ByVal BrojAgenta As String, ByVal ScenarioID As String, ByVal PackageID As String, ByVal NAPStatus As String)

        Dim connection As SqlConnection = New SqlConnection(GeneralFunctions.ConnString)
        Dim command As SqlCommand = New SqlCommand
        ' Left unassigned, so it is Nothing until BeginTransaction runs; the check in Catch relies
        ' on this when Open itself fails.
        Dim transaction As SqlTransaction

        Try
            command.CommandType = CommandType.StoredProcedure
            command.CommandText = "usp_ObeleziZaEPDNAP"

            command.Parameters.Clear()
            command.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDokumenta
            command.Parameters.Add("@VrstaDokumentaID", SqlDbType.Int).Value = VrstaDokumentaID
            command.Parameters.Add("@EPDStatus", SqlDbType.Int).Value = EPDStatus
            command.Parameters.Add("@BrojAgenta", SqlDbType.NVarChar).Value = BrojAgenta
            command.Parameters.Add("@ScenarioID", SqlDbType.VarChar).Value = ScenarioID
            command.Parameters.Add("@PackageID", SqlDbType.VarChar).Value = PackageID
            command.Parameters.Add("@NAPStatus", SqlDbType.VarChar).Value = NAPStatus

            ' The connection must be open before BeginTransaction, and command.Transaction must be
            ' that connection's transaction, or ExecuteNonQuery raises InvalidOperationException.
            connection.Open()
            command.Connection = connection
            transaction = connection.BeginTransaction
            command.Transaction = transaction
            command.ExecuteNonQuery()

            transaction.Commit()

        Catch Exception As Exception
            ' The caught exception is not kept as the inner exception; only its message, its
            ' Source text and its own InnerException carry over to what the caller sees.
            If transaction IsNot Nothing Then transaction.Rollback()
            Throw New Exception(Exception.Message + ", " + Exception.Source, Exception.InnerException)
        Finally
            ' Runs on success and on failure; Close on a connection that never opened does not
            ' throw, so a failed Open still reaches Dispose.
            command.Dispose()
            connection.Close()
            connection.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Puts a declaration back to its unmarked state by matching BrojDokumenta alone, with no
    ''' transaction because it is a single statement.
    ''' </summary>
    Public Sub ResetujStatusNAP(ByVal BrojDokumenta As String, ByVal VrstaDokumentaID As Integer)

        Dim connection As SqlConnection = New SqlConnection(GeneralFunctions.ConnString)
        Dim command As SqlCommand = New SqlCommand
        command.Connection = connection
        Try
            ' NAPStatus and NAPPoruka become empty strings rather than NULL, while ScenarioID and
            ' PackageID become NULL; afterwards UcitajScenarioZaDeklaraciju and
            ' UcitajPackageIDZaDeklaraciju return "" through their ISNULL, and
            ' DajTrenutniEPDStariStatus returns 0.
            command.CommandText = "UPDATE Deklaracija SET EPDStatus = 0, NAP = 0, NAPStatus = '', NAPPoruka = '', ScenarioID = NULL, PackageID = NULL WHERE BrojDokumenta = @BrojDokumenta"

            command.Parameters.Clear()
            command.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDokumenta

            connection.Open()
            command.ExecuteNonQuery()

        Catch Exception As Exception

            ' Read methods rethrow with the message only, without the Source text that the write
            ' methods append.
            Throw New Exception(Exception.Message, Exception.InnerException)

        Finally
            command.Dispose()
            connection.Close()
            connection.Dispose()
        End Try


    End Sub

    ''' <summary>
    ''' Returns the ScenarioID of one matching row. A NULL column comes back as "" through ISNULL,
    ''' while no matching row makes ExecuteScalar return Nothing, which converts to a Nothing
    ''' String.
    ''' </summary>
    Public Function UcitajScenarioZaDeklaraciju(ByVal BrojDokumenta As String) As String

        Dim connection As SqlConnection = New SqlConnection(GeneralFunctions.ConnString)
        Dim command As SqlCommand = New SqlCommand
        command.Connection = connection
        Try
            ' TOP 1 has no ORDER BY, so if several rows share the document number, which row
            ' supplies the value is not fixed.
            command.CommandText = "SELECT TOP 1 ISNULL(ScenarioID,'') FROM Deklaracija WHERE BrojDokumenta = @BrojDokumenta"

            command.Parameters.Clear()
            command.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDokumenta

            connection.Open()

            ' ExecuteScalar returns Object; the Return converts it implicitly to String.
            Return command.ExecuteScalar

        Catch Exception As Exception

            Throw New Exception(Exception.Message, Exception.InnerException)

        Finally
            command.Dispose()
            connection.Close()
            connection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Same lookup as UcitajScenarioZaDeklaraciju for PackageID: "" for a NULL column, Nothing when
    ''' no row matches.
    ''' </summary>
    Public Function UcitajPackageIDZaDeklaraciju(ByVal BrojDokumenta As String) As String

        Dim connection As SqlConnection = New SqlConnection(GeneralFunctions.ConnString)
        Dim command As SqlCommand = New SqlCommand
        command.Connection = connection
        Try
            command.CommandText = "SELECT TOP 1 ISNULL(PackageID,'') FROM Deklaracija WHERE BrojDokumenta = @BrojDokumenta"

            command.Parameters.Clear()
            command.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDokumenta

            connection.Open()

            Return command.ExecuteScalar

        Catch Exception As Exception

            Throw New Exception(Exception.Message, Exception.InnerException)

        Finally
            command.Dispose()
            connection.Close()
            connection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Fills a new DSDokumentacija.vDokumentacija table with declarations at EPDStatus 11 or 12,
    ''' NAP = 1 and NAPStatus KONT or PROS. KorisnikID must not be Nothing because Trim is called on
    ''' it; a blank value such as "  " trims to "" and returns rows for all users.
    ''' </summary>
    Public Function UcitajDeklaracijeZaEPDCert(ByVal KorisnikID As String) As DSDokumentacija.vDokumentacijaDataTable

        Dim connection As SqlConnection = New SqlConnection(GeneralFunctions.ConnString)
        Dim command As SqlCommand = New SqlCommand
        Dim adapter As SqlDataAdapter = New SqlDataAdapter
        Dim dataSet As New DSDokumentacija

        command.Connection = connection

        Try
            command.CommandText = "SELECT * FROM vDokumentacija WHERE EPDStatus IN (11,12) AND NAP = 1 AND NAPStatus IN ('KONT','PROS')"
            ' The filter text and the parameter are added under the same test, so the @KorisnikID
            ' name is never left in the query without a value.
            If KorisnikID.Trim <> "" Then
                command.CommandText = command.CommandText + " AND KorisnikID=@KorisnikID"
            End If

            command.Parameters.Clear()
            If KorisnikID.Trim <> "" Then
                command.Parameters.Add("@KorisnikID", SqlDbType.VarChar).Value = KorisnikID
            End If

            adapter.SelectCommand = command
            ' The connection was never opened here, so Fill opens it itself and closes it again
            ' when done; the Close in Finally only matters if Fill fails partway.
            adapter.Fill(dataSet.vDokumentacija)

            Return dataSet.vDokumentacija

        Catch Exception As Exception

            Throw New Exception(Exception.Message, Exception.InnerException)

        Finally
            connection.Close()
            connection.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Same shape as UcitajDeklaracijeZaEPDCert, but it selects NAPStatus KONT-POSLAT or
    ''' PROS-POSLAT. The same rule applies to KorisnikID: not Nothing, and blank means all users.
    ''' </summary>
    Public Function UcitajDeklaracijeZaProveruStatusa(ByVal KorisnikID As String) As DSDokumentacija.vDokumentacijaDataTable

        Dim connection As SqlConnection = New SqlConnection(GeneralFunctions.ConnString)
        Dim command As SqlCommand = New SqlCommand
        Dim adapter As SqlDataAdapter = New SqlDataAdapter
        Dim dataSet As New DSDokumentacija

        command.Connection = connection

        Try
            command.CommandText = "SELECT * FROM vDokumentacija WHERE EPDStatus IN (11,12) AND NAP = 1 AND NAPStatus IN ('KONT-POSLAT','PROS-POSLAT')"
            If KorisnikID.Trim <> "" Then
                command.CommandText = command.CommandText + " AND KorisnikID=@KorisnikID"
            End If

            command.Parameters.Clear()
            If KorisnikID.Trim <> "" Then
                command.Parameters.Add("@KorisnikID", SqlDbType.VarChar).Value = KorisnikID
            End If

            adapter.SelectCommand = command
            adapter.Fill(dataSet.vDokumentacija)

            Return dataSet.vDokumentacija

        Catch Exception As Exception

            Throw New Exception(Exception.Message, Exception.InnerException)

        Finally
            connection.Close()
            connection.Dispose()
        End Try


    End Function

    Public Function UcitajDeklaracijuZaEPD(ByVal BrojDokumenta As String) As DSDeklaracijaEPD

        Dim connection As SqlConnection = New SqlConnection(GeneralFunctions.ConnString)
        Dim command As SqlCommand = New SqlCommand
        Dim adapter As SqlDataAdapter = New SqlDataAdapter
        Dim dataSet As New DSDeklaracijaEPD
        command.Connection = connection

        Try
            ' The header row comes from the view vDeklaracija keyed on BrojDokumenta; the detail
            ' tables below match the same value against their BrojDeklaracije column.
            command.CommandText = "SELECT * FROM vDeklaracija WHERE BrojDokumenta = @BrojDokumenta"
            command.Parameters.Clear()
            command.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDokumenta

            adapter.SelectCommand = command
            adapter.Fill(dataSet.Deklaracija)

            ' Any query added to this chain must name its filter @BrojDokumenta, since Parameters
            ' is never cleared or extended after the first query.
            command.CommandText = "SELECT * FROM DeklaracijaNaimenovanje WHERE BrojDeklaracije = @BrojDokumenta"
            adapter.SelectCommand = command
            adapter.Fill(dataSet.DeklaracijaNaimenovanje)

            command.CommandText = "SELECT * FROM DeklaracijaObracun WHERE BrojDeklaracije = @BrojDokumenta"
            adapter.SelectCommand = command
            adapter.Fill(dataSet.DeklaracijaObracun)

            command.CommandText = "SELECT * FROM NaimPrilozeneIsprave WHERE BrojDeklaracije = @BrojDokumenta"
            adapter.SelectCommand = command
            adapter.Fill(dataSet.NaimPrilozeneIsprave)

            command.CommandText = "SELECT * FROM SpecifikacijaVozila WHERE BrojDeklaracije = @BrojDokumenta"
            adapter.SelectCommand = command
            adapter.Fill(dataSet.SpecifikacijaVozila)

            command.CommandText = "SELECT * FROM SpecifikacijaIsprava WHERE BrojDeklaracije = @BrojDokumenta"
            adapter.SelectCommand = command
            adapter.Fill(dataSet.SpecifikacijaIsprava)

            ' Tables with no matching rows stay empty in the returned dataset instead of causing
            ' an error.
            Return dataSet
        Catch Exception As Exception

            Throw New Exception(Exception.Message, Exception.InnerException)

        Finally

            connection.Close()
            connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Sets Autorizovan to 1 on every row with the given document number, inside a transaction like
    ''' the other write methods.
    ''' </summary>
    Public Sub ObeleziJCIAutorizovan(ByVal BrojDokumenta As String)

        Dim connection As SqlConnection = New SqlConnection(GeneralFunctions.ConnString)
        Dim command As SqlCommand = New SqlCommand
        Dim transaction As SqlTransaction

        Try
            command.CommandType = CommandType.Text
            command.CommandText = "UPDATE Deklaracija SET Autorizovan = @Autorizovan WHERE BrojDokumenta=@BrojDokumenta"

            command.Parameters.Clear()
            command.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDokumenta
            command.Parameters.Add("@Autorizovan", SqlDbType.Int).Value = 1

            connection.Open()
            command.Connection = connection
            transaction = connection.BeginTransaction
            command.Transaction = transaction
            command.ExecuteNonQuery()

            transaction.Commit()

        Catch Exception As Exception
            If transaction IsNot Nothing Then transaction.Rollback()
            Throw New Exception(Exception.Message + ", " + Exception.Source, Exception.InnerException)
        Finally
            command.Dispose()
            connection.Close()
            connection.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Saves one status message through usp_SnimiNAPPoruku. Open and BeginTransaction run before
    ''' the Try, so an error there reaches the caller as the original exception and Finally does not
    ''' run. Inside the Try the transaction always exists, which is why Rollback needs no Nothing
    ''' check.
    ''' </summary>
    Public Sub SnimiStatusnuPoruku(ByVal statusnaPoruka As General.EPDStatusnaPoruka)

        Dim connection As SqlConnection = New SqlConnection(GeneralFunctions.ConnString)
        Dim command As New SqlCommand
        connection.Open()
        Dim transaction As SqlTransaction = connection.BeginTransaction
        command.Connection = connection
        command.Transaction = transaction

        Try
            command.CommandType = CommandType.StoredProcedure
            command.CommandText = "usp_SnimiNAPPoruku"

            command.Parameters.Clear()
            ' Each property of the EPDStatusnaPoruka goes to one procedure parameter, and several
            ' names differ: IDPoruke goes to @MessageID, IDPaketa to @PackageID, SifraGreske to
            ' @ErrCode, TipGreske to @ErrType and OpisGreske to @ErrDescr. A property left Nothing
            ' gives the parameter no value instead of DBNull.
            command.Parameters.Add("@Operacija", SqlDbType.VarChar).Value = statusnaPoruka.Operacija
            command.Parameters.Add("@MessageID", SqlDbType.VarChar).Value = statusnaPoruka.IDPoruke
            command.Parameters.Add("@TipPoruke", SqlDbType.VarChar).Value = statusnaPoruka.TipPoruke
            command.Parameters.Add("@Rezultat", SqlDbType.VarChar).Value = statusnaPoruka.Rezultat
            command.Parameters.Add("@SifraPoruke", SqlDbType.VarChar).Value = statusnaPoruka.SifraPoruke
            command.Parameters.Add("@Opis", SqlDbType.NVarChar).Value = statusnaPoruka.Opis
            ' @Datum is the local clock when the message is saved, separate from DatumPoruke,
            ' which is passed as @DatumNAP.
            command.Parameters.Add("@Datum", SqlDbType.DateTime).Value = Date.Now
            command.Parameters.Add("@DatumNAP", SqlDbType.DateTime).Value = statusnaPoruka.DatumPoruke
            command.Parameters.Add("@PackageID", SqlDbType.VarChar).Value = statusnaPoruka.IDPaketa
            command.Parameters.Add("@ScenarioID", SqlDbType.VarChar).Value = statusnaPoruka.ScenarioID
            command.Parameters.Add("@CommunicationID", SqlDbType.VarChar).Value = statusnaPoruka.CommunicationID
            command.Parameters.Add("@StatusPoruke", SqlDbType.TinyInt).Value = statusnaPoruka.StatusPoruke
            command.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = statusnaPoruka.BrojDokumenta
            command.Parameters.Add("@KorisnikID", SqlDbType.VarChar).Value = statusnaPoruka.KorisnikID
            command.Parameters.Add("@ErrCode", SqlDbType.NVarChar).Value = statusnaPoruka.SifraGreske
            command.Parameters.Add("@ErrType", SqlDbType.NVarChar).Value = statusnaPoruka.TipGreske
            command.Parameters.Add("@ErrDescr", SqlDbType.NVarChar).Value = statusnaPoruka.OpisGreske
            command.Parameters.Add("@Prilog", SqlDbType.NVarChar).Value = statusnaPoruka.Prilog
            command.Parameters.Add("@BrojKontrolnik", SqlDbType.VarChar).Value = statusnaPoruka.BrojKontrolnik
            command.Parameters.Add("@LG", SqlDbType.NVarChar).Value = statusnaPoruka.LG

            command.ExecuteNonQuery()
            transaction.Commit()
        Catch Exception As Exception
            transaction.Rollback()
            ' Only the message is carried over here; the inner exception and Source are dropped.
            Throw New Exception(Exception.Message)
        Finally
            connection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Confirms a polling message by moving its StatusPoruke from 0 to 1. The WHERE clause limits
    ''' the change to POLLING rows still at 0, so a repeated call updates nothing and rows of other
    ''' operations are never touched. For example, a POLLING row at 0 changes to 1 and then no
    ''' longer appears in UcitajNepotvrdjenePollingPoruke.
    ''' </summary>
    Public Sub PotvridStatusPoruke(ByVal messageID As String)

        Dim connection As SqlConnection = New SqlConnection(GeneralFunctions.ConnString)
        Dim command As SqlCommand = New SqlCommand
        Dim transaction As SqlTransaction

        Try
            command.CommandType = CommandType.Text
            command.CommandText = "UPDATE NAPPoruka SET StatusPoruke = 1 WHERE MessageID=@MessageID AND Operacija = 'POLLING' AND StatusPoruke = 0"

            command.Parameters.Clear()
            command.Parameters.Add("@MessageID", SqlDbType.VarChar).Value = messageID

            connection.Open()
            command.Connection = connection
            transaction = connection.BeginTransaction
            command.Transaction = transaction
            command.ExecuteNonQuery()

            transaction.Commit()

        Catch Exception As Exception
            If transaction IsNot Nothing Then transaction.Rollback()
            Throw New Exception(Exception.Message + ", " + Exception.Source, Exception.InnerException)
        Finally
            command.Dispose()
            connection.Close()
            connection.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Records a successful send. It sets NAPStatus, sets EPDUpdate to 1 and raises EPDVerzija by
    ''' one. ISNULL makes a NULL version count as 0, so NULL becomes 1 and 3 becomes 4. Each call
    ''' adds one again, so calling it twice raises the version by two.
    ''' </summary>
    Public Sub ObeleziUspesnoPoslat(ByVal brojDeklaraicje As String, ByVal napStatus As String)

        Dim connection As SqlConnection = New SqlConnection(GeneralFunctions.ConnString)
        Dim command As SqlCommand = New SqlCommand
        Dim transaction As SqlTransaction

        Try
            command.CommandType = CommandType.Text
            command.CommandText = "UPDATE Deklaracija SET NAPStatus = @NAPStatus, EPDUpdate = 1, EPDVerzija = ISNULL(EPDVerzija,0) + 1 WHERE BrojDokumenta=@BrojDokumenta"

            command.Parameters.Clear()
            command.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = brojDeklaraicje
            command.Parameters.Add("@NAPStatus", SqlDbType.VarChar).Value = napStatus

            connection.Open()
            command.Connection = connection
            transaction = connection.BeginTransaction
            command.Transaction = transaction
            command.ExecuteNonQuery()

            transaction.Commit()

        Catch Exception As Exception
            If transaction IsNot Nothing Then transaction.Rollback()
            Throw New Exception(Exception.Message + ", " + Exception.Source, Exception.InnerException)
        Finally
            command.Dispose()
            connection.Close()
            connection.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Changes only NAPStatus and leaves EPDUpdate and EPDVerzija as they were, unlike
    ''' ObeleziUspesnoPoslat.
    ''' </summary>
    Public Sub ObeleziNijePoslat(ByVal brojDeklaraicje As String, ByVal napStatus As String)

        Dim connection As SqlConnection = New SqlConnection(GeneralFunctions.ConnString)
        Dim command As SqlCommand = New SqlCommand
        Dim transaction As SqlTransaction

        Try
            command.CommandType = CommandType.Text
            command.CommandText = "UPDATE Deklaracija SET NAPStatus = @NAPStatus WHERE BrojDokumenta=@BrojDokumenta"

            command.Parameters.Clear()
            command.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = brojDeklaraicje
            command.Parameters.Add("@NAPStatus", SqlDbType.VarChar).Value = napStatus

            connection.Open()
            command.Connection = connection
            transaction = connection.BeginTransaction
            command.Transaction = transaction
            command.ExecuteNonQuery()

            transaction.Commit()

        Catch Exception As Exception
            If transaction IsNot Nothing Then transaction.Rollback()
            Throw New Exception(Exception.Message + ", " + Exception.Source, Exception.InnerException)
        Finally
            command.Dispose()
            connection.Close()
            connection.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Chooses one of several UPDATE texts from napStatus, brojKontrolnik and napPoruka. The two
    ''' outer branches match each other and differ only in whether NAPPoruka is written. napStatus
    ''' must not be Nothing, because StartsWith is called on it.
    ''' </summary>
    Public Sub SnimiStatusDeklaracije(ByVal brojDeklaraicje As String, ByVal napStatus As String, ByVal brojKontrolnik As String, ByVal napPoruka As String)

        Dim connection As SqlConnection = New SqlConnection(GeneralFunctions.ConnString)
        Dim command As SqlCommand = New SqlCommand
        Dim transaction As SqlTransaction

        Try
            command.CommandType = CommandType.Text

            command.Parameters.Clear()
            ' IsNullOrEmpty treats "" the same as Nothing, so an empty message leaves the stored
            ' NAPPoruka unchanged.
            If Not String.IsNullOrEmpty(napPoruka) Then

                ' Matches KONT-prefixed statuses other than exactly KONT and KONT-GRESKA, so
                ' "KONT-OK" takes this path and raises EPDVerzija, while "KONT" falls through to
                ' the plain update further down. And is not short-circuiting, so all three tests
                ' are evaluated every time.
                If napStatus <> "KONT" And napStatus <> "KONT-GRESKA" And napStatus.StartsWith("KONT") Then
                    command.CommandText = "UPDATE Deklaracija SET NAPStatus = @NAPStatus, NAPPoruka = @NAPPoruka, EPDUpdate = 1, EPDVerzija = ISNULL(EPDVerzija,0) + 1 WHERE BrojDokumenta=@BrojDokumenta"
                Else
                    ' Only PROS-LG and PROS-OK move EPDStatus to 13. With a control number the row
                    ' also gets ERPStatus 1 and NAPBrojKontrolnik; with Nothing or "" it gets
                    ' neither. For example, "PROS-OK" with "" sets only NAPStatus, EPDStatus and
                    ' NAPPoruka.
                    If napStatus = "PROS-LG" Or napStatus = "PROS-OK" Then
                        If Not String.IsNullOrEmpty(brojKontrolnik) Then
                            command.CommandText = "UPDATE Deklaracija SET NAPStatus = @NAPStatus, EPDStatus = 13, ERPStatus = 1, NAPBrojKontrolnik = @BrojKontrolnik, NAPPoruka = @NAPPoruka WHERE BrojDokumenta=@BrojDokumenta"
                            ' Parameters are bound by name in a text command, so adding this one
                            ' before the shared parameters does no harm.
                            command.Parameters.Add("@BrojKontrolnik", SqlDbType.VarChar).Value = brojKontrolnik
                        Else
                            command.CommandText = "UPDATE Deklaracija SET NAPStatus = @NAPStatus, EPDStatus = 13, NAPPoruka = @NAPPoruka WHERE BrojDokumenta=@BrojDokumenta"
                        End If
                    Else
                        ' Every other status, including "KONT", "KONT-GRESKA" and "PROS", changes
                        ' only NAPStatus plus the message.
                        command.CommandText = "UPDATE Deklaracija SET NAPStatus = @NAPStatus, NAPPoruka = @NAPPoruka WHERE BrojDokumenta=@BrojDokumenta"
                    End If
                End If
                'Snimi i poruku za sve slucajeve
            Else

                ' Same decision as the branch above, with the same example outcomes, but none of
                ' these texts write NAPPoruka.
                If napStatus <> "KONT" And napStatus <> "KONT-GRESKA" And napStatus.StartsWith("KONT") Then
                    command.CommandText = "UPDATE Deklaracija SET NAPStatus = @NAPStatus, EPDUpdate = 1, EPDVerzija = ISNULL(EPDVerzija,0) + 1 WHERE BrojDokumenta=@BrojDokumenta"
                Else
                    If napStatus = "PROS-LG" Or napStatus = "PROS-OK" Then
                        If Not String.IsNullOrEmpty(brojKontrolnik) Then
                            command.CommandText = "UPDATE Deklaracija SET NAPStatus = @NAPStatus, EPDStatus = 13, ERPStatus = 1, NAPBrojKontrolnik = @BrojKontrolnik WHERE BrojDokumenta=@BrojDokumenta"
                            command.Parameters.Add("@BrojKontrolnik", SqlDbType.VarChar).Value = brojKontrolnik
                        Else
                            command.CommandText = "UPDATE Deklaracija SET NAPStatus = @NAPStatus, EPDStatus = 13 WHERE BrojDokumenta=@BrojDokumenta"
                        End If
                    Else
                        command.CommandText = "UPDATE Deklaracija SET NAPStatus = @NAPStatus WHERE BrojDokumenta=@BrojDokumenta"
                    End If
                End If
            End If

            ' The shared parameters are added only after CommandText has been chosen, since every
            ' branch uses both of them.
            command.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = brojDeklaraicje
            command.Parameters.Add("@NAPStatus", SqlDbType.VarChar).Value = napStatus
            ' @NAPPoruka is added on every path, even where the chosen statement does not
            ' reference it, so a missing message goes as DBNull.
            command.Parameters.Add("@NAPPoruka", SqlDbType.VarChar).Value = If(napPoruka Is Nothing, DBNull.Value, CObj(napPoruka))

            connection.Open()
            command.Connection = connection
            transaction = connection.BeginTransaction
            command.Transaction = transaction
            command.ExecuteNonQuery()

            transaction.Commit()

        Catch Exception As Exception
            If transaction IsNot Nothing Then transaction.Rollback()
            Throw New Exception(Exception.Message + ", " + Exception.Source, Exception.InnerException)
        Finally
            command.Dispose()
            connection.Close()
            connection.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Overwrites only NAPPoruka on the matching rows. Here napPoruka is not converted to DBNull
    ''' the way SnimiStatusDeklaracije does it, so the value goes to the parameter exactly as given.
    ''' </summary>
    Public Sub SnimiNAPPorukuZaDeklaraciju(ByVal brojDeklaraicje As String, ByVal napPoruka As String)

        Dim connection As SqlConnection = New SqlConnection(GeneralFunctions.ConnString)
        Dim command As SqlCommand = New SqlCommand
        Dim transaction As SqlTransaction

        Try
            command.CommandType = CommandType.Text
            command.Parameters.Clear()
            command.CommandText = "UPDATE Deklaracija SET NAPPoruka = @NAPPoruka WHERE BrojDokumenta=@BrojDokumenta"

            command.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = brojDeklaraicje
            command.Parameters.Add("@NAPPoruka", SqlDbType.VarChar).Value = napPoruka

            connection.Open()
            command.Connection = connection
            transaction = connection.BeginTransaction
            command.Transaction = transaction
            command.ExecuteNonQuery()

            transaction.Commit()

        Catch Exception As Exception
            If transaction IsNot Nothing Then transaction.Rollback()
            Throw New Exception(Exception.Message + ", " + Exception.Source, Exception.InnerException)
        Finally
            command.Dispose()
            connection.Close()
            connection.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the MessageID of the newest ACK message for the document, ordered by Datum
    ''' descending. A NULL MessageID comes back as "", and a document with no ACK rows makes it
    ''' return Nothing.
    ''' </summary>
    Public Function DajPoslednjuACKPorukuZaDeklaraciju(ByVal brojDokumenta As String) As String

        Dim connection As SqlConnection = New SqlConnection(GeneralFunctions.ConnString)
        Dim command As SqlCommand = New SqlCommand

        command.Connection = connection

        Try
            command.CommandText = "SELECT TOP 1 ISNULL(MessageID,'') FROM NAPPoruka WHERE BrojDokumenta = @BrojDokumenta AND Rezultat = 'ACK' ORDER BY Datum DESC"

            command.Parameters.Clear()
            command.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = brojDokumenta
            connection.Open()
            Return command.ExecuteScalar
        Catch Exception As Exception

            Throw New Exception(Exception.Message, Exception.InnerException)

        Finally
            command.Dispose()
            connection.Close()
            connection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns NAPStatus as stored, with NULL turned into "" by ISNULL and Nothing when no row
    ''' matches. After ResetujStatusNAP the stored value is already "".
    ''' </summary>
    Public Function DajTrenutniNAPEPDStatus(ByVal brojDokumenta As String) As String

        Dim connection As SqlConnection = New SqlConnection(GeneralFunctions.ConnString)
        Dim command As SqlCommand = New SqlCommand

        command.Connection = connection

        Try
            command.CommandText = "SELECT TOP 1 ISNULL(NAPStatus,'') FROM Deklaracija WHERE BrojDokumenta = @BrojDokumenta"

            command.Parameters.Clear()
            command.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = brojDokumenta
            connection.Open()
            Return command.ExecuteScalar
        Catch Exception As Exception

            Throw New Exception(Exception.Message, Exception.InnerException)

        Finally
            command.Dispose()
            connection.Close()
            connection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' The Object from ExecuteScalar is converted to Integer on return. No matching row gives
    ''' Nothing, which converts to 0, the same value ResetujStatusNAP writes. A NULL EPDStatus comes
    ''' back as DBNull, which VB cannot convert to Integer, so the call throws InvalidCastException.
    ''' </summary>
    Public Function DajTrenutniEPDStariStatus(ByVal brojDokumenta As String) As Integer

        Dim connection As SqlConnection = New SqlConnection(GeneralFunctions.ConnString)
        Dim command As SqlCommand = New SqlCommand

        command.Connection = connection

        Try
            command.CommandText = "SELECT TOP 1 EPDStatus FROM Deklaracija WHERE BrojDokumenta = @BrojDokumenta"

            command.Parameters.Clear()
            command.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = brojDokumenta
            connection.Open()
            Return command.ExecuteScalar
        Catch Exception As Exception

            Throw New Exception(Exception.Message, Exception.InnerException)

        Finally
            command.Dispose()
            connection.Close()
            connection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Looks up a declaration by ScenarioID, the opposite direction of UcitajScenarioZaDeklaraciju.
    ''' It returns Nothing when no row matches, and an arbitrary row if several share the scenario,
    ''' since TOP 1 has no ORDER BY.
    ''' </summary>
    Public Function DajBrojDeklaracijeZaScenarioID(ByVal scenarioID As String) As String

        Dim connection As SqlConnection = New SqlConnection(GeneralFunctions.ConnString)
        Dim command As SqlCommand = New SqlCommand

        command.Connection = connection

        Try
            command.CommandText = "SELECT TOP 1 BrojDokumenta FROM Deklaracija WHERE ScenarioID = @ScenarioID"

            command.Parameters.Clear()
            command.Parameters.Add("@ScenarioID", SqlDbType.VarChar).Value = scenarioID

            connection.Open()
            Return command.ExecuteScalar
        Catch Exception As Exception

            Throw New Exception(Exception.Message, Exception.InnerException)

        Finally
            command.Dispose()
            connection.Close()
            connection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Tells whether NAPPoruka already holds a row with both this MessageID and this ScenarioID.
    ''' COUNT always returns one row, so the scalar is never Nothing. For example, two stored copies
    ''' give 2, and the method returns True.
    ''' </summary>
    Public Function ProeriPorukuZaID(ByVal porukaID As String, ByVal scenarioID As String) As Boolean

        Dim connection As SqlConnection = New SqlConnection(GeneralFunctions.ConnString)
        Dim command As SqlCommand = New SqlCommand

        Dim broj As Integer = 0
        command.Connection = connection

        Try
            ' The BrojDokumenta alias only names the count column; ExecuteScalar reads the first
            ' column no matter what it is called.
            command.CommandText = "SELECT COUNT(*) BrojDokumenta FROM NAPPoruka WHERE MessageID = @MessageID AND ScenarioID = @ScenarioID"

            command.Parameters.Clear()
            command.Parameters.Add("@MessageID", SqlDbType.VarChar).Value = porukaID
            command.Parameters.Add("@ScenarioID", SqlDbType.VarChar).Value = scenarioID

            connection.Open()
            broj = command.ExecuteScalar

            Return broj > 0
        Catch Exception As Exception

            Throw New Exception(Exception.Message, Exception.InnerException)

        Finally
            command.Dispose()
            connection.Close()
            connection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns every polling message still at StatusPoruke 0, across all documents and with no
    ''' parameters; PotvridStatusPoruke takes a row out of this set, and OznaciPorukuNepotvrdjena
    ''' puts it back.
    ''' </summary>
    Public Function UcitajNepotvrdjenePollingPoruke() As DSDeklaracijaEPD.NAPPorukaDataTable

        Dim connection As SqlConnection = New SqlConnection(GeneralFunctions.ConnString)
        Dim command As SqlCommand = New SqlCommand
        Dim adapter As SqlDataAdapter = New SqlDataAdapter
        Dim dataSet As New DSDeklaracijaEPD

        command.Connection = connection

        Try
            command.CommandText = "SELECT * FROM NAPPoruka WHERE Operacija = 'POLLING' AND StatusPoruke = 0"

            adapter.SelectCommand = command
            adapter.Fill(dataSet.NAPPoruka)

            Return dataSet.NAPPoruka

        Catch Exception As Exception

            Throw New Exception(Exception.Message, Exception.InnerException)

        Finally
            connection.Close()
            connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' The reverse of PotvridStatusPoruke: moves a POLLING row from 1 back to 0. messageID has no
    ''' declared type, so it arrives as Object and is sent as VarChar.
    ''' </summary>
    Public Sub OznaciPorukuNepotvrdjena(ByVal messageID)

        Dim connection As SqlConnection = New SqlConnection(GeneralFunctions.ConnString)
        Dim command As SqlCommand = New SqlCommand
        Dim transaction As SqlTransaction

        Try
            command.CommandType = CommandType.Text
            command.CommandText = "UPDATE NAPPoruka SET StatusPoruke = 0 WHERE MessageID=@MessageID AND Operacija = 'POLLING' AND StatusPoruke = 1"

            command.Parameters.Clear()
            command.Parameters.Add("@MessageID", SqlDbType.VarChar).Value = messageID

            connection.Open()
            command.Connection = connection
            transaction = connection.BeginTransaction
            command.Transaction = transaction
            command.ExecuteNonQuery()

            transaction.Commit()

        Catch Exception As Exception
            If transaction IsNot Nothing Then transaction.Rollback()
            Throw New Exception(Exception.Message + ", " + Exception.Source, Exception.InnerException)
        Finally
            command.Dispose()
            connection.Close()
            connection.Dispose()
        End Try

    End Sub


    ''' <summary>
    ''' Lists the document's messages newest first. GETMESSAGE rows are left out, and a row is kept
    ''' only if Rezultat is CusResMessage, ErrCode is non-empty, or the operation is POLLING. Under
    ''' SQL NULL rules, a NULL TipPoruke fails the != test and the row is dropped, and a NULL
    ''' ErrCode does not count as non-empty.
    ''' </summary>
    Public Function UcitajPorukeZaDeklaraciju(ByVal BrojDokumenta As String) As DSDeklaracijaEPD.NAPPorukaDataTable

        Dim connection As SqlConnection = New SqlConnection(GeneralFunctions.ConnString)
        Dim command As SqlCommand = New SqlCommand
        Dim adapter As SqlDataAdapter = New SqlDataAdapter
        Dim dataSet As New DSDeklaracijaEPD

        command.Connection = connection

        Try
            command.CommandText = "SELECT * FROM NAPPoruka WHERE BrojDokumenta = @BrojDokumenta AND TipPoruke != 'GETMESSAGE' AND (Rezultat = 'CusResMessage' OR ErrCode != '' OR Operacija = 'POLLING') ORDER BY Datum Desc"

            command.Parameters.Clear()
            command.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDokumenta

            adapter.SelectCommand = command
            adapter.Fill(dataSet.NAPPoruka)

            Return dataSet.NAPPoruka

        Catch Exception As Exception

            Throw New Exception(Exception.Message, Exception.InnerException)

        Finally
            connection.Close()
            connection.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Returns the Prilog of the message with SifraPoruke 420 that has the highest PorukaID, which
    ''' is treated as the newest. It returns Nothing when there is no such message.
    ''' </summary>
    Public Function UcitajCarinskiRacun(ByVal BrojDokumenta As String) As String
        Dim connection As SqlConnection = New SqlConnection(GeneralFunctions.ConnString)
        Dim command As SqlCommand = New SqlCommand

        command.Connection = connection

        Try
            command.CommandText = "SELECT TOP 1 Prilog FROM NAPPoruka WHERE BrojDokumenta = @BrojDokumenta AND SifraPoruke = 420 Order by PorukaID desc"

            command.Parameters.Clear()
            command.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDokumenta
            connection.Open()
            Return command.ExecuteScalar
        Catch Exception As Exception

            Throw New Exception(Exception.Message, Exception.InnerException)

        Finally
            command.Dispose()
            connection.Close()
            connection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Like UcitajCarinskiRacun, but it accepts any of the codes 429, 431 or 599, and the highest
    ''' PorukaID wins among them. For example, a 429 row with PorukaID 10 and a 599 row with
    ''' PorukaID 12 give the Prilog of row 12.
    ''' </summary>
    Public Function UcitajJCI(ByVal BrojDokumenta As String) As String
        Dim connection As SqlConnection = New SqlConnection(GeneralFunctions.ConnString)
        Dim command As SqlCommand = New SqlCommand

        command.Connection = connection

        Try
            command.CommandText = "SELECT TOP 1 Prilog FROM NAPPoruka WHERE BrojDokumenta = @BrojDokumenta AND SifraPoruke IN (429,431,599) Order by PorukaID desc"

            command.Parameters.Clear()
            command.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDokumenta
            connection.Open()
            Return command.ExecuteScalar
        Catch Exception As Exception

            Throw New Exception(Exception.Message, Exception.InnerException)

        Finally
            command.Dispose()
            connection.Close()
            connection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Loads a single message by PorukaID into a new typed table, which stays empty when the id
    ''' does not exist.
    ''' </summary>
    Public Function UcitajNAPPoruku(ByVal IDPoruke As Integer) As DSDeklaracijaEPD.NAPPorukaDataTable

        Dim connection As SqlConnection = New SqlConnection(GeneralFunctions.ConnString)
        Dim command As SqlCommand = New SqlCommand
        Dim adapter As SqlDataAdapter = New SqlDataAdapter
        Dim dataSet As New DSDeklaracijaEPD

        command.Connection = connection

        Try
            command.CommandText = "SELECT * FROM NAPPoruka WHERE PorukaID = @PorukaID"
            command.Parameters.Clear()
            command.Parameters.Add("@PorukaID", SqlDbType.Int).Value = IDPoruke

            adapter.SelectCommand = command
            adapter.Fill(dataSet.NAPPoruka)

            Return dataSet.NAPPoruka

        Catch Exception As Exception

            Throw New Exception(Exception.Message, Exception.InnerException)

        Finally
            connection.Close()
            connection.Dispose()
        End Try


    End Function

End Class
