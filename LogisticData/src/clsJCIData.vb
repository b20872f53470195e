Imports Logistic.Documents
Imports Logistic.General
Imports System.Data.SqlClient

''' <summary>
''' Data access for customs declarations. Every method opens its own connection from ConnString and
''' closes it before returning, so no state is kept between calls. Each writing method except
''' SnimiBrojKontrolnikZaJCI runs its commands in a transaction of its own.
''' </summary>
Public Class clsJCIData

#Region "JCI Cuva objekte Deklaracije i Naimenovanja"

    ''' <summary>
    ''' Updates when a declaration with this number already exists and inserts otherwise. After an
    ''' insert, Deklaracija.BrojDokumenta holds the number the database generated.
    ''' </summary>
    Public Sub SnimiDeklaraciju(ByVal Deklaracija As Logistic.Documents.clsDeklaracija)
        ' The check and the save run on separate connections and transactions.
        If ProveriDeklaraciju(Deklaracija.BrojDokumenta) Then
            ' Update path. Items, calculations and documents are then written with the declaration
            ' number each of those objects already carries. A declaration loaded from the database
            ' must therefore have that number filled in every child.
            AzurirajDeklaraciju(Deklaracija)
        Else
            ' Insert path. Whatever number the declaration holds is not sent. The procedure
            ' generates a new number, and the insert then copies it into the header and into every
            ' child object.
            SnimiNovuDeklaraciju(Deklaracija)
        End If

    End Sub

    ' Proverava da li je nesto snimljeno u tabeli Deklaracija
    Public Function ProveriDeklaraciju(ByVal BrojDokumenta As String) As Boolean
        ' u slucaju da je novi dokument ID je prazan string ""
        Dim Konekcija As New SqlConnection(ConnString)
        ' Returns the @Odgovor bit set by usp_ProveriDeklaraciju for this document number.
        Dim Komanda As New SqlCommand
        ' One variable serves both parameters. After the second assignment it points only to
        ' @Odgovor, which is the parameter whose direction is set next.
        Dim PProveriDeklaraciju As SqlParameter
        ' Stays False only until the output is read. Any failure before that point throws instead
        ' of returning False.
        Dim Odgovor As Boolean = False

        ' This is a stored procedure call, so SqlClient binds each argument by its parameter name,
        ' not by its position.
        Komanda.CommandType = CommandType.StoredProcedure
        Komanda.CommandText = "usp_ProveriDeklaraciju"
        Komanda.Connection = Konekcija
        ' This Add overload takes the value as Object and infers the type from it. The String
        ' therefore goes out as NVarChar, sized from its length.
        PProveriDeklaraciju = Komanda.Parameters.Add("@BrojDokumenta", BrojDokumenta)
        ' Bit comes back as a Boolean. A fixed-length output type like this needs no size.
        PProveriDeklaraciju = Komanda.Parameters.Add("@Odgovor", SqlDbType.Bit)
        PProveriDeklaraciju.Direction = ParameterDirection.Output

        ' Open runs before the Try, so a failed Open reaches the caller unwrapped and skips the
        ' Finally.
        Konekcija.Open()

        Try
            ' No result set is read. The answer arrives only through the output parameter, which
            ' SqlClient fills once the call returns.
            Komanda.ExecuteNonQuery()
            ' The procedure must set @Odgovor. If it is left as DBNull, CBool throws an
            ' InvalidCastException.
            Odgovor = CBool(Komanda.Parameters("@Odgovor").Value)
            ' Returning inside the Try still runs the Finally first, so the connection is closed
            ' before the caller receives the value.
            Return Odgovor
        Catch Ex As Exception
            ' Callers get a plain Exception that carries only the message. The original type and
            ' stack trace are not kept.
            Throw New Exception(Ex.Message)
        Finally
            ' Runs on success and on failure alike, but only for errors raised inside the Try.
            Komanda.Dispose()
            Konekcija.Close()
            Konekcija.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Reads a single column with a plain parameterized query rather than a procedure, so any
    ''' change to the EPDStatus column affects this text directly.
    ''' </summary>
    Public Function DajEPDStatusDeklaracije(ByVal BrojDokumenta As String) As Integer
        Dim Konekcija As New SqlConnection(ConnString)
        Dim Komanda As New SqlCommand
        ' Nothing assigned to an Integer is 0, the same value that an unknown document number
        ' yields below.
        Dim EPDStatus As Integer = Nothing

        Komanda.CommandType = CommandType.Text
        ' The value reaches the server as @BrojDokumenta and is never spliced into the SQL text.
        Komanda.CommandText = "SELECT EPDStatus FROM Deklaracija WHERE BrojDokumenta = @BrojDokumenta"
        Komanda.Connection = Konekcija
        ' Same inferring Add overload as in ProveriDeklaraciju, so the number is sent as NVarChar.
        Komanda.Parameters.Add("@BrojDokumenta", BrojDokumenta)

        ' Open sits outside the Try here too, with the same effect as in ProveriDeklaraciju.
        Konekcija.Open()

        Try
            ' ExecuteScalar returns Nothing when no row matches, and CInt(Nothing) is 0, so an
            ' unknown number reads as status 0. A NULL EPDStatus comes back as DBNull, and CInt
            ' throws on it.
            EPDStatus = CInt(Komanda.ExecuteScalar())
            Return EPDStatus
        Catch Ex As Exception
            ' Only the message is passed on. The type, the stack trace and the inner exception of
            ' the failure are all dropped.
            Throw New Exception(Ex.Message)
        Finally
            ' Runs after the Return above as well as after a throw.
            Komanda.Dispose()
            Konekcija.Close()
            Konekcija.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Inserts the header, then every item with its duty calculations and attached documents, all
    ''' in one transaction. The generated number is written back into the declaration and into every
    ''' child object.
    ''' </summary>
    Private Sub SnimiNovuDeklaraciju(ByVal Deklaracija As Logistic.Documents.clsDeklaracija)
        ' The connection is opened only after every header parameter is set. An error while
        ' reading the declaration's properties therefore happens before any database work, with no
        ' transaction to undo.
        Dim Konekcija As New SqlConnection(ConnString)
        ' Header command. The three commands below serve items, calculations and documents. Each
        ' is reused for every row of its kind and has its parameters cleared on each pass.
        Dim Komanda As New SqlCommand
        Dim KomandaNaimenovanje As New SqlCommand
        Dim KomandaObracunDazbina As New SqlCommand
        Dim KomandaPrilozeneIsprave As New SqlCommand
        ' Loop variables for the three nested levels, declared here and filled by the For Each
        ' loops.
        Dim Naim As Logistic.Documents.clsNaimenovanje
        Dim Obracun As Logistic.Documents.clsObracunDazbina
        Dim Isprava As Logistic.Documents.clsPrilozeneIsprave
        ' Kept so the output can be set up. The value itself is read back below by parameter name.
        Dim PBrojDokumenta As SqlParameter
        ' Starts empty and receives the generated number right after the header insert.
        Dim BrojDokumenta As String = ""

        Komanda.CommandType = CommandType.StoredProcedure
        ' Generates the declaration number and returns it through @BrojDokumenta.
        Komanda.CommandText = "usp_InsertDeklaracija"

        ' Unassigned, so it stays Nothing until BeginTransaction succeeds. The Catch relies on
        ' that to decide whether to roll back.
        Dim Transakcija As SqlTransaction

        ' The Try starts before any parameter is built. A failure anywhere from here on is
        ' wrapped, and all four commands are still disposed.
        Try
            ' Snimanje Deklaracije - zaglavlje
            Komanda.Parameters.Clear()

            ' The insert sends the original document number, while the declaration's own number is
            ' output only. VarChar without a size lets SqlClient size each value from its length.
            Komanda.Parameters.Add("@BrojOriginalDokumenta", SqlDbType.VarChar).Value = Deklaracija.BrojOriginalDokumenta
            Komanda.Parameters.Add("@OrgJedID", SqlDbType.VarChar).Value = Deklaracija.OrgJedID
            Komanda.Parameters.Add("@KorisnikID", SqlDbType.VarChar).Value = Deklaracija.KorisnikID
            Komanda.Parameters.Add("@Pozicija", SqlDbType.NVarChar).Value = Deklaracija.Pozicija
            Komanda.Parameters.Add("@Opis", SqlDbType.NVarChar).Value = Deklaracija.Opis
            ' Sent as Int here. The update path sends the same property as VarChar.
            Komanda.Parameters.Add("@VrstaDokumentaID", SqlDbType.Int).Value = Deklaracija.VrstaDokumentaID
            Komanda.Parameters.Add("@Postupak", SqlDbType.VarChar).Value = Deklaracija.Postupak
            ' TinyInt holds 0 to 255. A value outside that range fails when the command executes,
            ' and the whole insert is then rolled back.
            Komanda.Parameters.Add("@SpecifikacijaVozila", SqlDbType.TinyInt).Value = Deklaracija.SpecifikacijaVozila
            ' The Boolean property is sent as Bit.
            Komanda.Parameters.Add("@SpisakPosiljke", SqlDbType.Bit).Value = Deklaracija.SpisakPosiljke

            ' Added here without the HasValue check that the update path applies to the same
            ' property.
            Komanda.Parameters.Add("@KCDatum", SqlDbType.DateTime).Value = Deklaracija.KCDatum
            ' KCStatus is sent only on insert. The update path does not pass it.
            Komanda.Parameters.Add("@KCStatus", SqlDbType.Int).Value = Deklaracija.KCStatus

            ' Each box field goes out under its own name, and binding is by name. The procedure's
            ' parameter list and these properties must therefore change together.
            Komanda.Parameters.Add("@RUB1P1", SqlDbType.NVarChar).Value = Deklaracija.RUB1P1
            Komanda.Parameters.Add("@RUB1P2", SqlDbType.NVarChar).Value = Deklaracija.RUB1P2
            Komanda.Parameters.Add("@RUB1P3", SqlDbType.NVarChar).Value = Deklaracija.RUB1P3
            Komanda.Parameters.Add("@RUB2P1", SqlDbType.NVarChar).Value = Deklaracija.RUB2P1
            Komanda.Parameters.Add("@RUB2P2", SqlDbType.NVarChar).Value = Deklaracija.RUB2P2
            Komanda.Parameters.Add("@RUB2P3", SqlDbType.NVarChar).Value = Deklaracija.RUB2P3
            Komanda.Parameters.Add("@RUB2P4", SqlDbType.NVarChar).Value = Deklaracija.RUB2P4
            Komanda.Parameters.Add("@RUB2P5", SqlDbType.NVarChar).Value = Deklaracija.RUB2P5
            ' Int fields, so the property values must fit in 32 bits.
            Komanda.Parameters.Add("@RUB3P1", SqlDbType.Int).Value = Deklaracija.RUB3P1
            Komanda.Parameters.Add("@RUB3P2", SqlDbType.Int).Value = Deklaracija.RUB3P2
            Komanda.Parameters.Add("@RUB4P1", SqlDbType.NVarChar).Value = Deklaracija.RUB4P1
            Komanda.Parameters.Add("@RUB5P1", SqlDbType.Int).Value = Deklaracija.RUB5P1
            Komanda.Parameters.Add("@RUB6P1", SqlDbType.Int).Value = Deklaracija.RUB6P1
            Komanda.Parameters.Add("@RUB7P1", SqlDbType.NVarChar).Value = Deklaracija.RUB7P1
            Komanda.Parameters.Add("@RUB7P2", SqlDbType.NVarChar).Value = Deklaracija.RUB7P2
            Komanda.Parameters.Add("@RUB8P1", SqlDbType.NVarChar).Value = Deklaracija.RUB8P1
            Komanda.Parameters.Add("@RUB8P2", SqlDbType.NVarChar).Value = Deklaracija.RUB8P2
            Komanda.Parameters.Add("@RUB8P3", SqlDbType.NVarChar).Value = Deklaracija.RUB8P3
            Komanda.Parameters.Add("@RUB8P4", SqlDbType.NVarChar).Value = Deklaracija.RUB8P4
            Komanda.Parameters.Add("@RUB8P5", SqlDbType.NVarChar).Value = Deklaracija.RUB8P5
            Komanda.Parameters.Add("@RUB9P1", SqlDbType.NVarChar).Value = Deklaracija.RUB9P1
            Komanda.Parameters.Add("@RUB9P2", SqlDbType.NVarChar).Value = Deklaracija.RUB9P2
            Komanda.Parameters.Add("@RUB9P3", SqlDbType.NVarChar).Value = Deklaracija.RUB9P3
            Komanda.Parameters.Add("@RUB10P1", SqlDbType.NVarChar).Value = Deklaracija.RUB10P1
            Komanda.Parameters.Add("@RUB10P2", SqlDbType.NVarChar).Value = Deklaracija.RUB10P2
            Komanda.Parameters.Add("@RUB11P1", SqlDbType.NVarChar).Value = Deklaracija.RUB11P1
            Komanda.Parameters.Add("@RUB12P1", SqlDbType.NVarChar).Value = Deklaracija.RUB12P1
            Komanda.Parameters.Add("@RUB13P1", SqlDbType.NVarChar).Value = Deklaracija.RUB13P1
            Komanda.Parameters.Add("@RUB14P1", SqlDbType.NVarChar).Value = Deklaracija.RUB14P1
            Komanda.Parameters.Add("@RUB14P2", SqlDbType.NVarChar).Value = Deklaracija.RUB14P2
            Komanda.Parameters.Add("@RUB14P3", SqlDbType.NVarChar).Value = Deklaracija.RUB14P3
            Komanda.Parameters.Add("@RUB14P4", SqlDbType.NVarChar).Value = Deklaracija.RUB14P4
            Komanda.Parameters.Add("@RUB14P5", SqlDbType.NVarChar).Value = Deklaracija.RUB14P5
            Komanda.Parameters.Add("@RUB14PP", SqlDbType.NVarChar).Value = Deklaracija.RUB14PP
            Komanda.Parameters.Add("@RUB15P1", SqlDbType.NVarChar).Value = Deklaracija.RUB15P1
            Komanda.Parameters.Add("@RUB15P2", SqlDbType.NVarChar).Value = Deklaracija.RUB15P2
            Komanda.Parameters.Add("@RUB15P3", SqlDbType.NVarChar).Value = Deklaracija.RUB15P3
            Komanda.Parameters.Add("@RUB16P1", SqlDbType.NVarChar).Value = Deklaracija.RUB16P1
            Komanda.Parameters.Add("@RUB16P2", SqlDbType.NVarChar).Value = Deklaracija.RUB16P2
            Komanda.Parameters.Add("@RUB17P1", SqlDbType.NVarChar).Value = Deklaracija.RUB17P1
            Komanda.Parameters.Add("@RUB17P2", SqlDbType.NVarChar).Value = Deklaracija.RUB17P2
            Komanda.Parameters.Add("@RUB17P3", SqlDbType.NVarChar).Value = Deklaracija.RUB17P3
            Komanda.Parameters.Add("@RUB18P1", SqlDbType.NVarChar).Value = Deklaracija.RUB18P1
            Komanda.Parameters.Add("@RUB18P2", SqlDbType.NVarChar).Value = Deklaracija.RUB18P2
            Komanda.Parameters.Add("@RUB18P3", SqlDbType.NVarChar).Value = Deklaracija.RUB18P3
            ' Another TinyInt field, limited to 0 to 255 like SpecifikacijaVozila.
            Komanda.Parameters.Add("@RUB19P1", SqlDbType.TinyInt).Value = Deklaracija.RUB19P1
            Komanda.Parameters.Add("@RUB20P1", SqlDbType.NVarChar).Value = Deklaracija.RUB20P1
            Komanda.Parameters.Add("@RUB20P2", SqlDbType.NVarChar).Value = Deklaracija.RUB20P2
            Komanda.Parameters.Add("@RUB20P3", SqlDbType.NVarChar).Value = Deklaracija.RUB20P3
            Komanda.Parameters.Add("@RUB21P1", SqlDbType.NVarChar).Value = Deklaracija.RUB21P1
            Komanda.Parameters.Add("@RUB21P2", SqlDbType.NVarChar).Value = Deklaracija.RUB21P2
            Komanda.Parameters.Add("@RUB21P3", SqlDbType.NVarChar).Value = Deklaracija.RUB21P3
            Komanda.Parameters.Add("@RUB22P1", SqlDbType.NVarChar).Value = Deklaracija.RUB22P1
            Komanda.Parameters.Add("@RUB22P2", SqlDbType.Money).Value = Deklaracija.RUB22P2
            Komanda.Parameters.Add("@RUB23P1", SqlDbType.Decimal).Value = Deklaracija.RUB23P1
            Komanda.Parameters.Add("@RUB24P1", SqlDbType.VarChar).Value = Deklaracija.RUB24P1
            Komanda.Parameters.Add("@RUB24P2", SqlDbType.VarChar).Value = Deklaracija.RUB24P2
            Komanda.Parameters.Add("@RUB25P1", SqlDbType.VarChar).Value = Deklaracija.RUB25P1
            Komanda.Parameters.Add("@RUB26P1", SqlDbType.VarChar).Value = Deklaracija.RUB26P1
            Komanda.Parameters.Add("@RUB27P1", SqlDbType.NVarChar).Value = Deklaracija.RUB27P1
            Komanda.Parameters.Add("@RUB28P1", SqlDbType.NVarChar).Value = Deklaracija.RUB28P1
            Komanda.Parameters.Add("@RUB28P2", SqlDbType.NVarChar).Value = Deklaracija.RUB28P2
            Komanda.Parameters.Add("@RUB29P1", SqlDbType.VarChar).Value = Deklaracija.RUB29P1
            Komanda.Parameters.Add("@RUB30P1", SqlDbType.NVarChar).Value = Deklaracija.RUB30P1
            ' The header boxes jump from 30 to 48 here. Boxes 31 to 47 belong to each item and are
            ' saved per item below.
            Komanda.Parameters.Add("@RUB48P1", SqlDbType.VarChar).Value = Deklaracija.RUB48P1
            Komanda.Parameters.Add("@RUB48P2", SqlDbType.VarChar).Value = Deklaracija.RUB48P2
            Komanda.Parameters.Add("@RUB48P3", SqlDbType.VarChar).Value = Deklaracija.RUB48P3
            Komanda.Parameters.Add("@RUB48P4", SqlDbType.VarChar).Value = Deklaracija.RUB48P4
            Komanda.Parameters.Add("@RUB48P5", SqlDbType.VarChar).Value = Deklaracija.RUB48P5
            Komanda.Parameters.Add("@RUB49P1", SqlDbType.VarChar).Value = Deklaracija.RUB49P1
            Komanda.Parameters.Add("@RUB49P2", SqlDbType.VarChar).Value = Deklaracija.RUB49P2
            Komanda.Parameters.Add("@RUB49P3", SqlDbType.VarChar).Value = Deklaracija.RUB49P3
            Komanda.Parameters.Add("@RUB49P4", SqlDbType.VarChar).Value = Deklaracija.RUB49P4
            Komanda.Parameters.Add("@RUB50P1", SqlDbType.NVarChar).Value = Deklaracija.RUB50P1
            Komanda.Parameters.Add("@RUB50P2", SqlDbType.NVarChar).Value = Deklaracija.RUB50P2
            Komanda.Parameters.Add("@RUB50P3", SqlDbType.NVarChar).Value = Deklaracija.RUB50P3
            Komanda.Parameters.Add("@RUB50P4", SqlDbType.NVarChar).Value = Deklaracija.RUB50P4
            Komanda.Parameters.Add("@RUB50P5", SqlDbType.NVarChar).Value = Deklaracija.RUB50P5
            Komanda.Parameters.Add("@RUB50P6", SqlDbType.NVarChar).Value = Deklaracija.RUB50P6
            Komanda.Parameters.Add("@RUB51P1", SqlDbType.NVarChar).Value = Deklaracija.RUB51P1
            Komanda.Parameters.Add("@RUB51P2", SqlDbType.NVarChar).Value = Deklaracija.RUB51P2
            Komanda.Parameters.Add("@RUB51P3", SqlDbType.NVarChar).Value = Deklaracija.RUB51P3
            Komanda.Parameters.Add("@RUB51P4", SqlDbType.NVarChar).Value = Deklaracija.RUB51P4
            Komanda.Parameters.Add("@RUB51P5", SqlDbType.NVarChar).Value = Deklaracija.RUB51P5
            Komanda.Parameters.Add("@RUB51P6", SqlDbType.NVarChar).Value = Deklaracija.RUB51P6
            Komanda.Parameters.Add("@RUB52P1", SqlDbType.NVarChar).Value = Deklaracija.RUB52P1
            Komanda.Parameters.Add("@RUB52P2", SqlDbType.NVarChar).Value = Deklaracija.RUB52P2
            Komanda.Parameters.Add("@RUB52P3", SqlDbType.NVarChar).Value = Deklaracija.RUB52P3
            Komanda.Parameters.Add("@RUB52P4", SqlDbType.NVarChar).Value = Deklaracija.RUB52P4
            Komanda.Parameters.Add("@RUB53P1", SqlDbType.VarChar).Value = Deklaracija.RUB53P1
            Komanda.Parameters.Add("@RUB54P1", SqlDbType.NVarChar).Value = Deklaracija.RUB54P1
            Komanda.Parameters.Add("@RUB54P2", SqlDbType.NVarChar).Value = Deklaracija.RUB54P2
            Komanda.Parameters.Add("@RUB54P3", SqlDbType.NVarChar).Value = Deklaracija.RUB54P3
            Komanda.Parameters.Add("@RUB54P4", SqlDbType.NVarChar).Value = Deklaracija.RUB54P4
            Komanda.Parameters.Add("@RUB54P5", SqlDbType.NVarChar).Value = Deklaracija.RUB54P5
            Komanda.Parameters.Add("@RUB54P6", SqlDbType.NVarChar).Value = Deklaracija.RUB54P6


            ' The lettered box groups follow the numbered ones. AP, CP, DJP and BP are sent the
            ' same way on update.
            Komanda.Parameters.Add("@RUBAP1", SqlDbType.NVarChar).Value = Deklaracija.RUBAP1
            Komanda.Parameters.Add("@RUBAP2", SqlDbType.VarChar).Value = Deklaracija.RUBAP2
            Komanda.Parameters.Add("@RUBAP3", SqlDbType.NVarChar).Value = Deklaracija.RUBAP3

            Komanda.Parameters.Add("@RUBCP1", SqlDbType.NVarChar).Value = Deklaracija.RUBCP1
            Komanda.Parameters.Add("@RUBCP2", SqlDbType.VarChar).Value = Deklaracija.RUBCP2
            Komanda.Parameters.Add("@RUBCP3", SqlDbType.NVarChar).Value = Deklaracija.RUBCP3

            Komanda.Parameters.Add("@RUBDJP1", SqlDbType.NVarChar).Value = Deklaracija.RUBDJP1
            Komanda.Parameters.Add("@RUBDJP2", SqlDbType.NVarChar).Value = Deklaracija.RUBDJP2
            Komanda.Parameters.Add("@RUBDJP3", SqlDbType.Int).Value = Deklaracija.RUBDJP3
            Komanda.Parameters.Add("@RUBDJP4", SqlDbType.NVarChar).Value = Deklaracija.RUBDJP4
            Komanda.Parameters.Add("@RUBDJP5", SqlDbType.NVarChar).Value = Deklaracija.RUBDJP5

            Komanda.Parameters.Add("@RUBBP1", SqlDbType.NVarChar).Value = Deklaracija.RUBBP1

            ' SqlClient needs a size for a variable-length output parameter. The number comes back
            ' cut to 14 characters, so this must stay at least as long as the number
            ' usp_InsertDeklaracija generates.
            PBrojDokumenta = Komanda.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar, 14)
            ' Output only, so nothing is sent in. SqlClient fills Value when ExecuteNonQuery
            ' returns.
            PBrojDokumenta.Direction = ParameterDirection.Output

            ' Sends the object's Izmena in and receives the value the procedure sets back out.
            Dim PIzmena As New SqlParameter("@Izmena", SqlDbType.Timestamp)
            ' Timestamp is an 8-byte binary type. InputOutput sends the caller's value and also
            ' receives the one the procedure assigns.
            PIzmena.Direction = ParameterDirection.InputOutput
            ' Whatever the declaration holds is sent as it is. This code does not inspect it.
            PIzmena.Value = Deklaracija.Izmena
            ' Added last, after the output parameter. Its position has no effect because the
            ' procedure binds by name.
            Komanda.Parameters.Add(PIzmena)

            ' Because Open is inside the Try, a failed Open lands in the Catch with no
            ' transaction, and only the Finally cleanup does any work.
            Konekcija.Open()

            ' Assigned after Open. Either order works, as long as it is set before the command
            ' executes.
            Komanda.Connection = Konekcija

            ' The header and all child rows share this transaction. A failure in any item,
            ' calculation or document therefore also undoes the header insert.
            Transakcija = Konekcija.BeginTransaction
            ' SqlClient refuses to run a command on a connection with a pending local transaction
            ' unless the command is enlisted in it. Every command below therefore gets this same
            ' object.
            Komanda.Transaction = Transakcija

            ' Must run before the loops, because every child row needs the number the procedure
            ' returns here.
            Komanda.ExecuteNonQuery()

            ' Obecebano je da ce se proveriti gresku i da ce se u slucaju greske izvrsiti rallback
            BrojDokumenta = CStr(Komanda.Parameters("@BrojDokumenta").Value)
            ' The object takes the generated number before Commit. After a rollback it keeps a
            ' number that was never stored.
            Deklaracija.BrojDokumenta = BrojDokumenta
            ' Items inserted below are sent this refreshed Izmena, so this assignment must stay
            ' before the loop.
            Deklaracija.Izmena = CType(PIzmena.Value, Byte())

            ' Items are written in collection order. Their RedniBroj values are sent as they are
            ' and never renumbered.
            For Each Naim In Deklaracija.Naimenovanja
                'sve dok ne bude implementcije multi-line komponentu
                If DemoVerzija = True AndAlso Naim.RedniBroj > 10 Then
                    ' Leaves only the item loop, not the method, so the rows saved so far are
                    ' still committed. Example: with items numbered 1 to 12 in order, items 1 to
                    ' 10 are stored and items 11 and 12 are left out.
                    Exit For
                End If
                ' Snimanje Naimenovanja 
                Naim.BrojDeklaracije = Deklaracija.BrojDokumenta

                ' Set again on every pass. This command serves only one procedure, so the value is
                ' the same each time.
                KomandaNaimenovanje.CommandType = CommandType.StoredProcedure
                KomandaNaimenovanje.CommandText = "usp_InsertNaimenovanje"
                ' Parameters.Add appends to the collection. Without the Clear, the second item
                ' would repeat every parameter name and the call would fail.
                KomandaNaimenovanje.Parameters.Clear()

                ' The freshly generated header number, which was also copied into
                ' Naim.BrojDeklaracije just above.
                KomandaNaimenovanje.Parameters.Add("@BrojDeklaracije", SqlDbType.VarChar).Value = Deklaracija.BrojDokumenta
                KomandaNaimenovanje.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = Naim.RedniBroj
                KomandaNaimenovanje.Parameters.Add("@StopaCarine", SqlDbType.Money).Value = Naim.StopaCarine
                KomandaNaimenovanje.Parameters.Add("@StopaPoreza", SqlDbType.Money).Value = Naim.StopaPoreza
                KomandaNaimenovanje.Parameters.Add("@SifraAkciza", SqlDbType.VarChar).Value = Naim.SifraAkciza
                ' Only the two insert paths send this field. The update path leaves it out.
                KomandaNaimenovanje.Parameters.Add("@SpecifikacijaIsprava", SqlDbType.TinyInt).Value = Naim.SpecifikacijaIsprava
                KomandaNaimenovanje.Parameters.Add("@SpecifikacijaR44", SqlDbType.TinyInt).Value = Naim.SpecifikacijaR44
                KomandaNaimenovanje.Parameters.Add("@RUB31P1", SqlDbType.Int).Value = Naim.RUB31P1
                KomandaNaimenovanje.Parameters.Add("@RUB31P2", SqlDbType.NVarChar).Value = Naim.RUB31P2
                ' NText carries long text, and the value is sent without a declared size.
                KomandaNaimenovanje.Parameters.Add("@RUB31P3", SqlDbType.NText).Value = Naim.RUB31P3
                KomandaNaimenovanje.Parameters.Add("@RUB31P4", SqlDbType.NText).Value = Naim.RUB31P4
                KomandaNaimenovanje.Parameters.Add("@RUB33P1", SqlDbType.VarChar).Value = Naim.RUB33P1
                KomandaNaimenovanje.Parameters.Add("@RUB33P2", SqlDbType.VarChar).Value = Naim.RUB33P2
                KomandaNaimenovanje.Parameters.Add("@RUB33P3", SqlDbType.VarChar).Value = Naim.RUB33P3
                KomandaNaimenovanje.Parameters.Add("@RUB33P4I", SqlDbType.VarChar).Value = Naim.RUB33P4I
                KomandaNaimenovanje.Parameters.Add("@RUB33P4II", SqlDbType.VarChar).Value = Naim.RUB33P4II
                KomandaNaimenovanje.Parameters.Add("@RUB33P5I", SqlDbType.VarChar).Value = Naim.RUB33P5I
                KomandaNaimenovanje.Parameters.Add("@RUB33P5II", SqlDbType.VarChar).Value = Naim.RUB33P5II
                KomandaNaimenovanje.Parameters.Add("@RUB34P1", SqlDbType.NVarChar).Value = Naim.RUB34P1
                KomandaNaimenovanje.Parameters.Add("@RUB35P1", SqlDbType.Money).Value = Naim.RUB35P1
                KomandaNaimenovanje.Parameters.Add("@RUB36P1", SqlDbType.NVarChar).Value = Naim.RUB36P1
                KomandaNaimenovanje.Parameters.Add("@RUB37P1I", SqlDbType.NVarChar).Value = Naim.RUB37P1I
                KomandaNaimenovanje.Parameters.Add("@RUB37P1II", SqlDbType.NVarChar).Value = Naim.RUB37P1II
                KomandaNaimenovanje.Parameters.Add("@RUB37P2", SqlDbType.NVarChar).Value = Naim.RUB37P2
                KomandaNaimenovanje.Parameters.Add("@RUB38P1", SqlDbType.Money).Value = Naim.RUB38P1
                KomandaNaimenovanje.Parameters.Add("@RUB39P1", SqlDbType.NVarChar).Value = Naim.RUB39P1
                KomandaNaimenovanje.Parameters.Add("@RUB39P2", SqlDbType.NVarChar).Value = Naim.RUB39P2
                KomandaNaimenovanje.Parameters.Add("@RUB40P1", SqlDbType.VarChar).Value = Naim.RUB40P1
                KomandaNaimenovanje.Parameters.Add("@RUB40P2", SqlDbType.VarChar).Value = Naim.RUB40P2
                KomandaNaimenovanje.Parameters.Add("@RUB40P3", SqlDbType.VarChar).Value = Naim.RUB40P3
                KomandaNaimenovanje.Parameters.Add("@RUB40P4", SqlDbType.VarChar).Value = Naim.RUB40P4
                KomandaNaimenovanje.Parameters.Add("@RUB40P5", SqlDbType.Int).Value = Naim.RUB40P5
                KomandaNaimenovanje.Parameters.Add("@RUB41P1", SqlDbType.Money).Value = Naim.RUB41P1
                KomandaNaimenovanje.Parameters.Add("@RUB42P1", SqlDbType.Money).Value = Naim.RUB42P1
                KomandaNaimenovanje.Parameters.Add("@RUB43P1", SqlDbType.Int).Value = Naim.RUB43P1
                KomandaNaimenovanje.Parameters.Add("@RUB44P1", SqlDbType.NText).Value = Naim.RUB44P1
                KomandaNaimenovanje.Parameters.Add("@RUB45P1", SqlDbType.Money).Value = Naim.RUB45P1
                KomandaNaimenovanje.Parameters.Add("@RUB46P1", SqlDbType.Money).Value = Naim.RUB46P1
                ' The property RUB47Ukupno feeds @RUB47P1 in all three item writers.
                KomandaNaimenovanje.Parameters.Add("@RUB47P1", SqlDbType.NVarChar).Value = Naim.RUB47Ukupno
                KomandaNaimenovanje.Parameters.Add("@MRN", SqlDbType.NVarChar).Value = Naim.MRN
                KomandaNaimenovanje.Parameters.Add("@SpecEUR", SqlDbType.TinyInt).Value = Naim.SpecEUR
                ' Each item gets the Izmena returned by the header insert, not the one the caller
                ' started with.
                KomandaNaimenovanje.Parameters.Add("@Izmena", SqlDbType.Timestamp).Value = Deklaracija.Izmena

                ' Connection and transaction are set again on each pass. Without the Transaction,
                ' the call would be refused while the header's transaction is open.
                KomandaNaimenovanje.Connection = Konekcija
                KomandaNaimenovanje.Transaction = Transakcija
                ' One round trip for the item, then one each for its calculations and documents,
                ' before the next item starts.
                KomandaNaimenovanje.ExecuteNonQuery()

                ' Snimanje tabele Obracun dazbina
                For Each Obracun In Naim.Obracuni
                    ' The update path reads Obracun.BrojDeklaracije instead of the header number,
                    ' so the generated number is written back here.
                    Obracun.BrojDeklaracije = Deklaracija.BrojDokumenta
                    KomandaObracunDazbina.CommandType = CommandType.StoredProcedure
                    KomandaObracunDazbina.CommandText = "usp_InsertObracunDazbina"
                    KomandaObracunDazbina.Parameters.Clear()

                    KomandaObracunDazbina.Parameters.Add("@BrojDeklaracije", SqlDbType.VarChar).Value = Deklaracija.BrojDokumenta
                    ' The item number is taken from the calculation object, not from
                    ' Naim.RedniBroj. Nothing here checks that the two agree.
                    KomandaObracunDazbina.Parameters.Add("@NaimRBr", SqlDbType.Int).Value = Obracun.NaimRBr
                    KomandaObracunDazbina.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = Obracun.RedniBroj
                    KomandaObracunDazbina.Parameters.Add("@Vrsta", SqlDbType.VarChar).Value = Obracun.Vrsta
                    KomandaObracunDazbina.Parameters.Add("@Osnovica", SqlDbType.VarChar).Value = Obracun.Osnovica
                    KomandaObracunDazbina.Parameters.Add("@Stopa", SqlDbType.VarChar).Value = Obracun.Stopa
                    KomandaObracunDazbina.Parameters.Add("@Iznos", SqlDbType.VarChar).Value = Obracun.Iznos
                    KomandaObracunDazbina.Parameters.Add("@NacinPlacanja", SqlDbType.VarChar).Value = Obracun.NacinPlacanja
                    KomandaObracunDazbina.Connection = Konekcija
                    KomandaObracunDazbina.Transaction = Transakcija
                    ' Each calculation is a separate call inside the shared transaction.
                    KomandaObracunDazbina.ExecuteNonQuery()

                Next

                ' Snimanje tabele Prilozene isprave
                For Each Isprava In Naim.PrilozeneIsprave
                    ' The update path reads Isprava.BrojDeklaracije, so the generated number is
                    ' written back here too.
                    Isprava.BrojDeklaracije = Deklaracija.BrojDokumenta
                    KomandaPrilozeneIsprave.CommandType = CommandType.StoredProcedure
                    KomandaPrilozeneIsprave.CommandText = "usp_InsertPrilozenaIsprava"
                    KomandaPrilozeneIsprave.Parameters.Clear()

                    KomandaPrilozeneIsprave.Parameters.Add("@BrojDeklaracije", SqlDbType.VarChar).Value = Deklaracija.BrojDokumenta
                    ' As with calculations, the item number comes from the document object and is
                    ' not checked against Naim.RedniBroj.
                    KomandaPrilozeneIsprave.Parameters.Add("@NaimRBr", SqlDbType.Int).Value = Isprava.NaimRBr
                    KomandaPrilozeneIsprave.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = Isprava.RedniBroj
                    KomandaPrilozeneIsprave.Parameters.Add("@Sifra", SqlDbType.VarChar).Value = Isprava.Sifra
                    ' The procedure parameter @S receives the Zbirni property.
                    KomandaPrilozeneIsprave.Parameters.Add("@S", SqlDbType.VarChar).Value = Isprava.Zbirni
                    KomandaPrilozeneIsprave.Parameters.Add("@OriginalDok", SqlDbType.NVarChar).Value = Isprava.OriginalDok
                    KomandaPrilozeneIsprave.Parameters.Add("@Iznos", SqlDbType.VarChar).Value = Isprava.Iznos
                    ' Valuta sits in a different position here than in the other two document
                    ' writers, and it is VarChar here but NVarChar there. Position has no effect
                    ' on a call bound by name.
                    KomandaPrilozeneIsprave.Parameters.Add("@Valuta", SqlDbType.VarChar).Value = Isprava.Valuta
                    KomandaPrilozeneIsprave.Parameters.Add("@CI", SqlDbType.VarChar).Value = Isprava.CI
                    KomandaPrilozeneIsprave.Parameters.Add("@VrstaIsprave", SqlDbType.NVarChar).Value = Isprava.VrstaIsprave
                    KomandaPrilozeneIsprave.Parameters.Add("@BrojDok", SqlDbType.NVarChar).Value = Isprava.BrojDok
                    KomandaPrilozeneIsprave.Parameters.Add("@Godina", SqlDbType.VarChar).Value = Isprava.Godina
                    KomandaPrilozeneIsprave.Parameters.Add("@Proizvod", SqlDbType.NVarChar).Value = Isprava.Proizvod
                    KomandaPrilozeneIsprave.Parameters.Add("@Datum", SqlDbType.VarChar).Value = Isprava.Datum
                    KomandaPrilozeneIsprave.Parameters.Add("@PIB", SqlDbType.VarChar).Value = Isprava.PIB

                    KomandaPrilozeneIsprave.Connection = Konekcija
                    KomandaPrilozeneIsprave.Transaction = Transakcija
                    KomandaPrilozeneIsprave.ExecuteNonQuery()

                Next
            Next

            ' The header and all child rows are committed only here. Anything thrown before this
            ' point leaves none of them stored.
            Transakcija.Commit()

        Catch Ex As Exception
            ' Transakcija is Nothing when the failure came before BeginTransaction, and then there
            ' is nothing to undo.
            If Transakcija IsNot Nothing Then Transakcija.Rollback()
            ' Only the message survives. The caught exception is not attached as inner exception.
            Throw New Exception(Ex.Message)
        Finally
            ' All four commands are disposed, even when the loops never used them.
            Komanda.Dispose()
            KomandaNaimenovanje.Dispose()
            KomandaObracunDazbina.Dispose()
            KomandaPrilozeneIsprave.Dispose()
            Konekcija.Close()
            Konekcija.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Updates the header, deletes stored items numbered beyond the current count, then updates
    ''' each item and its calculations and sends each document through the insert procedure. One
    ''' command object is reused for every step, all inside one transaction.
    ''' </summary>
    Private Sub AzurirajDeklaraciju(ByVal Deklaracija As Logistic.Documents.clsDeklaracija)
        ' One connection and one transaction serve the header, the item cleanup, the items, the
        ' calculations and the documents.
        Dim Konekcija As New SqlConnection(ConnString)
        ' The only command in this method. Its type, text and parameters are replaced at each
        ' step, so each step sets all three before executing.
        Dim Komanda As New SqlCommand

        Komanda.CommandType = CommandType.StoredProcedure
        ' Updates the header row identified by the declaration number.
        Komanda.CommandText = "usp_UpdateDeklaracija"

        Dim Naim As Logistic.Documents.clsNaimenovanje
        Dim Obracun As Logistic.Documents.clsObracunDazbina
        Dim Isprava As Logistic.Documents.clsPrilozeneIsprave
        ' Nothing until BeginTransaction runs. The Catch tests for that before rolling back.
        Dim Transakcija As SqlTransaction

        Try
            ' Snimanje Deklaracije - zaglavlje
            Komanda.Parameters.Clear()
            ' On update, the declaration's own number identifies the row. The insert sends the
            ' original document number instead.
            Komanda.Parameters.Add("@BrojDeklaracije", SqlDbType.VarChar).Value = Deklaracija.BrojDokumenta
            Komanda.Parameters.Add("@OrgJedID", SqlDbType.VarChar).Value = Deklaracija.OrgJedID
            Komanda.Parameters.Add("@KorisnikID", SqlDbType.VarChar).Value = Deklaracija.KorisnikID
            Komanda.Parameters.Add("@Pozicija", SqlDbType.NVarChar).Value = Deklaracija.Pozicija
            Komanda.Parameters.Add("@Opis", SqlDbType.NVarChar).Value = Deklaracija.Opis

            ' TipDokumenta and Napomena are sent only on update. The insert does not pass them.
            Komanda.Parameters.Add("@TipDokumenta", SqlDbType.Int).Value = Deklaracija.TipDokumenta
            ' VarChar here, while the insert sends the same property as Int.
            Komanda.Parameters.Add("@VrstaDokumentaID", SqlDbType.VarChar).Value = Deklaracija.VrstaDokumentaID
            Komanda.Parameters.Add("@Postupak", SqlDbType.VarChar).Value = Deklaracija.Postupak
            Komanda.Parameters.Add("@Napomena", SqlDbType.NVarChar).Value = Deklaracija.Napomena
            Komanda.Parameters.Add("@SpecifikacijaVozila", SqlDbType.TinyInt).Value = Deklaracija.SpecifikacijaVozila
            Komanda.Parameters.Add("@SpisakPosiljke", SqlDbType.Bit).Value = Deklaracija.SpisakPosiljke

            Komanda.Parameters.Add("@RUB1P1", SqlDbType.NVarChar).Value = Deklaracija.RUB1P1
            Komanda.Parameters.Add("@RUB1P2", SqlDbType.NVarChar).Value = Deklaracija.RUB1P2
            Komanda.Parameters.Add("@RUB1P3", SqlDbType.NVarChar).Value = Deklaracija.RUB1P3
            ' RUB1P4 appears only on the update path.
            Komanda.Parameters.Add("@RUB1P4", SqlDbType.NVarChar).Value = Deklaracija.RUB1P4
            Komanda.Parameters.Add("@RUB2P1", SqlDbType.NVarChar).Value = Deklaracija.RUB2P1
            Komanda.Parameters.Add("@RUB2P2", SqlDbType.NVarChar).Value = Deklaracija.RUB2P2
            Komanda.Parameters.Add("@RUB2P3", SqlDbType.NVarChar).Value = Deklaracija.RUB2P3
            Komanda.Parameters.Add("@RUB2P4", SqlDbType.NVarChar).Value = Deklaracija.RUB2P4
            Komanda.Parameters.Add("@RUB2P5", SqlDbType.NVarChar).Value = Deklaracija.RUB2P5
            Komanda.Parameters.Add("@RUB3P1", SqlDbType.Int).Value = Deklaracija.RUB3P1
            Komanda.Parameters.Add("@RUB3P2", SqlDbType.Int).Value = Deklaracija.RUB3P2
            Komanda.Parameters.Add("@RUB4P1", SqlDbType.NVarChar).Value = Deklaracija.RUB4P1
            Komanda.Parameters.Add("@RUB5P1", SqlDbType.Int).Value = Deklaracija.RUB5P1
            Komanda.Parameters.Add("@RUB6P1", SqlDbType.Int).Value = Deklaracija.RUB6P1
            Komanda.Parameters.Add("@RUB7P1", SqlDbType.NVarChar).Value = Deklaracija.RUB7P1
            Komanda.Parameters.Add("@RUB7P2", SqlDbType.NVarChar).Value = Deklaracija.RUB7P2
            Komanda.Parameters.Add("@RUB8P1", SqlDbType.NVarChar).Value = Deklaracija.RUB8P1
            Komanda.Parameters.Add("@RUB8P2", SqlDbType.NVarChar).Value = Deklaracija.RUB8P2
            Komanda.Parameters.Add("@RUB8P3", SqlDbType.NVarChar).Value = Deklaracija.RUB8P3
            Komanda.Parameters.Add("@RUB8P4", SqlDbType.NVarChar).Value = Deklaracija.RUB8P4
            Komanda.Parameters.Add("@RUB8P5", SqlDbType.NVarChar).Value = Deklaracija.RUB8P5
            Komanda.Parameters.Add("@RUB9P1", SqlDbType.NVarChar).Value = Deklaracija.RUB9P1
            Komanda.Parameters.Add("@RUB9P2", SqlDbType.NVarChar).Value = Deklaracija.RUB9P2
            Komanda.Parameters.Add("@RUB9P3", SqlDbType.NVarChar).Value = Deklaracija.RUB9P3
            Komanda.Parameters.Add("@RUB10P1", SqlDbType.NVarChar).Value = Deklaracija.RUB10P1
            Komanda.Parameters.Add("@RUB10P2", SqlDbType.NVarChar).Value = Deklaracija.RUB10P2
            Komanda.Parameters.Add("@RUB11P1", SqlDbType.NVarChar).Value = Deklaracija.RUB11P1
            Komanda.Parameters.Add("@RUB12P1", SqlDbType.NVarChar).Value = Deklaracija.RUB12P1
            Komanda.Parameters.Add("@RUB13P1", SqlDbType.NVarChar).Value = Deklaracija.RUB13P1
            Komanda.Parameters.Add("@RUB14P1", SqlDbType.NVarChar).Value = Deklaracija.RUB14P1
            Komanda.Parameters.Add("@RUB14P2", SqlDbType.NVarChar).Value = Deklaracija.RUB14P2
            Komanda.Parameters.Add("@RUB14P3", SqlDbType.NVarChar).Value = Deklaracija.RUB14P3
            Komanda.Parameters.Add("@RUB14P4", SqlDbType.NVarChar).Value = Deklaracija.RUB14P4
            Komanda.Parameters.Add("@RUB14P5", SqlDbType.NVarChar).Value = Deklaracija.RUB14P5
            Komanda.Parameters.Add("@RUB14PP", SqlDbType.NVarChar).Value = Deklaracija.RUB14PP
            Komanda.Parameters.Add("@RUB15P1", SqlDbType.NVarChar).Value = Deklaracija.RUB15P1
            Komanda.Parameters.Add("@RUB15P2", SqlDbType.NVarChar).Value = Deklaracija.RUB15P2
            Komanda.Parameters.Add("@RUB15P3", SqlDbType.NVarChar).Value = Deklaracija.RUB15P3
            Komanda.Parameters.Add("@RUB16P1", SqlDbType.NVarChar).Value = Deklaracija.RUB16P1
            Komanda.Parameters.Add("@RUB16P2", SqlDbType.NVarChar).Value = Deklaracija.RUB16P2
            Komanda.Parameters.Add("@RUB17P1", SqlDbType.NVarChar).Value = Deklaracija.RUB17P1
            Komanda.Parameters.Add("@RUB17P2", SqlDbType.NVarChar).Value = Deklaracija.RUB17P2
            Komanda.Parameters.Add("@RUB17P3", SqlDbType.NVarChar).Value = Deklaracija.RUB17P3
            Komanda.Parameters.Add("@RUB18P1", SqlDbType.NVarChar).Value = Deklaracija.RUB18P1
            Komanda.Parameters.Add("@RUB18P2", SqlDbType.NVarChar).Value = Deklaracija.RUB18P2
            Komanda.Parameters.Add("@RUB18P3", SqlDbType.NVarChar).Value = Deklaracija.RUB18P3
            Komanda.Parameters.Add("@RUB19P1", SqlDbType.TinyInt).Value = Deklaracija.RUB19P1
            Komanda.Parameters.Add("@RUB20P1", SqlDbType.NVarChar).Value = Deklaracija.RUB20P1
            Komanda.Parameters.Add("@RUB20P2", SqlDbType.NVarChar).Value = Deklaracija.RUB20P2
            Komanda.Parameters.Add("@RUB20P3", SqlDbType.NVarChar).Value = Deklaracija.RUB20P3
            Komanda.Parameters.Add("@RUB21P1", SqlDbType.NVarChar).Value = Deklaracija.RUB21P1
            Komanda.Parameters.Add("@RUB21P2", SqlDbType.NVarChar).Value = Deklaracija.RUB21P2
            Komanda.Parameters.Add("@RUB21P3", SqlDbType.NVarChar).Value = Deklaracija.RUB21P3
            Komanda.Parameters.Add("@RUB22P1", SqlDbType.NVarChar).Value = Deklaracija.RUB22P1
            Komanda.Parameters.Add("@RUB22P2", SqlDbType.Money).Value = Deklaracija.RUB22P2
            Komanda.Parameters.Add("@RUB23P1", SqlDbType.Decimal).Value = Deklaracija.RUB23P1
            Komanda.Parameters.Add("@RUB24P1", SqlDbType.VarChar).Value = Deklaracija.RUB24P1
            Komanda.Parameters.Add("@RUB24P2", SqlDbType.VarChar).Value = Deklaracija.RUB24P2
            Komanda.Parameters.Add("@RUB25P1", SqlDbType.VarChar).Value = Deklaracija.RUB25P1
            Komanda.Parameters.Add("@RUB26P1", SqlDbType.VarChar).Value = Deklaracija.RUB26P1
            Komanda.Parameters.Add("@RUB27P1", SqlDbType.NVarChar).Value = Deklaracija.RUB27P1
            Komanda.Parameters.Add("@RUB28P1", SqlDbType.NVarChar).Value = Deklaracija.RUB28P1
            Komanda.Parameters.Add("@RUB28P2", SqlDbType.NVarChar).Value = Deklaracija.RUB28P2
            Komanda.Parameters.Add("@RUB29P1", SqlDbType.VarChar).Value = Deklaracija.RUB29P1
            Komanda.Parameters.Add("@RUB30P1", SqlDbType.NVarChar).Value = Deklaracija.RUB30P1
            Komanda.Parameters.Add("@RUB48P1", SqlDbType.VarChar).Value = Deklaracija.RUB48P1
            Komanda.Parameters.Add("@RUB48P2", SqlDbType.VarChar).Value = Deklaracija.RUB48P2
            Komanda.Parameters.Add("@RUB48P3", SqlDbType.VarChar).Value = Deklaracija.RUB48P3
            Komanda.Parameters.Add("@RUB48P4", SqlDbType.VarChar).Value = Deklaracija.RUB48P4
            Komanda.Parameters.Add("@RUB48P5", SqlDbType.VarChar).Value = Deklaracija.RUB48P5
            Komanda.Parameters.Add("@RUB49P1", SqlDbType.VarChar).Value = Deklaracija.RUB49P1
            Komanda.Parameters.Add("@RUB49P2", SqlDbType.VarChar).Value = Deklaracija.RUB49P2
            Komanda.Parameters.Add("@RUB49P3", SqlDbType.VarChar).Value = Deklaracija.RUB49P3
            Komanda.Parameters.Add("@RUB49P4", SqlDbType.VarChar).Value = Deklaracija.RUB49P4
            Komanda.Parameters.Add("@RUB50P1", SqlDbType.NVarChar).Value = Deklaracija.RUB50P1
            Komanda.Parameters.Add("@RUB50P2", SqlDbType.NVarChar).Value = Deklaracija.RUB50P2
            Komanda.Parameters.Add("@RUB50P3", SqlDbType.NVarChar).Value = Deklaracija.RUB50P3
            Komanda.Parameters.Add("@RUB50P4", SqlDbType.NVarChar).Value = Deklaracija.RUB50P4
            Komanda.Parameters.Add("@RUB50P5", SqlDbType.NVarChar).Value = Deklaracija.RUB50P5
            Komanda.Parameters.Add("@RUB50P6", SqlDbType.NVarChar).Value = Deklaracija.RUB50P6
            Komanda.Parameters.Add("@RUB51P1", SqlDbType.NVarChar).Value = Deklaracija.RUB51P1
            Komanda.Parameters.Add("@RUB51P2", SqlDbType.NVarChar).Value = Deklaracija.RUB51P2
            Komanda.Parameters.Add("@RUB51P3", SqlDbType.NVarChar).Value = Deklaracija.RUB51P3
            Komanda.Parameters.Add("@RUB51P4", SqlDbType.NVarChar).Value = Deklaracija.RUB51P4
            Komanda.Parameters.Add("@RUB51P5", SqlDbType.NVarChar).Value = Deklaracija.RUB51P5
            Komanda.Parameters.Add("@RUB51P6", SqlDbType.NVarChar).Value = Deklaracija.RUB51P6
            Komanda.Parameters.Add("@RUB52P1", SqlDbType.NVarChar).Value = Deklaracija.RUB52P1
            Komanda.Parameters.Add("@RUB52P2", SqlDbType.NVarChar).Value = Deklaracija.RUB52P2
            Komanda.Parameters.Add("@RUB52P3", SqlDbType.NVarChar).Value = Deklaracija.RUB52P3
            Komanda.Parameters.Add("@RUB52P4", SqlDbType.NVarChar).Value = Deklaracija.RUB52P4
            Komanda.Parameters.Add("@RUB53P1", SqlDbType.VarChar).Value = Deklaracija.RUB53P1
            Komanda.Parameters.Add("@RUB54P1", SqlDbType.NVarChar).Value = Deklaracija.RUB54P1
            Komanda.Parameters.Add("@RUB54P2", SqlDbType.NVarChar).Value = Deklaracija.RUB54P2
            Komanda.Parameters.Add("@RUB54P3", SqlDbType.NVarChar).Value = Deklaracija.RUB54P3
            Komanda.Parameters.Add("@RUB54P4", SqlDbType.NVarChar).Value = Deklaracija.RUB54P4
            Komanda.Parameters.Add("@RUB54P5", SqlDbType.NVarChar).Value = Deklaracija.RUB54P5
            Komanda.Parameters.Add("@RUB54P6", SqlDbType.NVarChar).Value = Deklaracija.RUB54P6

            Komanda.Parameters.Add("@RUBAP1", SqlDbType.NVarChar).Value = Deklaracija.RUBAP1
            Komanda.Parameters.Add("@RUBAP2", SqlDbType.VarChar).Value = Deklaracija.RUBAP2
            Komanda.Parameters.Add("@RUBAP3", SqlDbType.NVarChar).Value = Deklaracija.RUBAP3

            Komanda.Parameters.Add("@RUBCP1", SqlDbType.NVarChar).Value = Deklaracija.RUBCP1
            Komanda.Parameters.Add("@RUBCP2", SqlDbType.VarChar).Value = Deklaracija.RUBCP2
            Komanda.Parameters.Add("@RUBCP3", SqlDbType.NVarChar).Value = Deklaracija.RUBCP3

            Komanda.Parameters.Add("@RUBDJP1", SqlDbType.NVarChar).Value = Deklaracija.RUBDJP1
            Komanda.Parameters.Add("@RUBDJP2", SqlDbType.NVarChar).Value = Deklaracija.RUBDJP2
            Komanda.Parameters.Add("@RUBDJP3", SqlDbType.Int).Value = Deklaracija.RUBDJP3
            Komanda.Parameters.Add("@RUBDJP4", SqlDbType.NVarChar).Value = Deklaracija.RUBDJP4
            Komanda.Parameters.Add("@RUBDJP5", SqlDbType.NVarChar).Value = Deklaracija.RUBDJP5

            Komanda.Parameters.Add("@RUBBP1", SqlDbType.NVarChar).Value = Deklaracija.RUBBP1

            ' Without a value, @KCDatum is not sent at all. usp_UpdateDeklaracija then relies on
            ' its own default for that parameter and fails if it has none.
            If Deklaracija.KCDatum.HasValue Then
                ' The Nullable itself is assigned. Since HasValue was checked, it always carries a
                ' date here.
                Komanda.Parameters.Add("@KCDatum", SqlDbType.DateTime).Value = Deklaracija.KCDatum
            End If

            ' The same InputOutput timestamp as on insert. The value returned here is what the
            ' declaration holds after a successful save.
            Dim PIzmena As New SqlParameter("@Izmena", SqlDbType.Timestamp)
            PIzmena.Direction = ParameterDirection.InputOutput
            PIzmena.Value = Deklaracija.Izmena
            Komanda.Parameters.Add(PIzmena)

            ' Inside the Try, so a failed Open reaches the Catch while Transakcija is still
            ' Nothing.
            Konekcija.Open()
            Komanda.Connection = Konekcija

            Transakcija = Konekcija.BeginTransaction
            ' Stays set through every later step, because the command object never changes.
            Komanda.Transaction = Transakcija

            ' The header goes first, so a failed header update stops the method before any item is
            ' touched.
            Komanda.ExecuteNonQuery()
            ' Snimanje naimenovanja
            ' Prvo brisemo viska

            ' Prvo brisanje viskih naimenovanja
            Komanda.CommandType = CommandType.Text
            ' Plain SQL inside the same transaction. The statement names only the item table, not
            ' the calculation or document tables.
            Komanda.CommandText = "DELETE DeklaracijaNaimenovanje WHERE BrojDeklaracije=@BrojDeklaracije AND RedniBroj>@RedniBroj"
            ' Clearing the collection drops PIzmena from it, but the variable still holds the
            ' parameter. The value written back by the header update is still read at the end.
            Komanda.Parameters.Clear()
            ' Uses the header's number, while the item updates below use each item's own number.
            Komanda.Parameters.Add("@BrojDeklaracije", SqlDbType.VarChar).Value = Deklaracija.BrojDokumenta
            ' Items are expected to be numbered 1 to Count without gaps, because every stored item
            ' numbered above Count is deleted. Example: five items stored and three in the
            ' collection deletes items 4 and 5.
            Komanda.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = Deklaracija.Naimenovanja.Count
            ' Runs before the item updates. Example: with items numbered 1, 2 and 5, Count is 3,
            ' so stored item 5 is deleted first and its update is sent afterwards.
            Komanda.ExecuteNonQuery()

            ' Snimanje Naimenovanja 
            For Each Naim In Deklaracija.Naimenovanja

                ' The command text is set again on every pass because the inner loops switch the
                ' shared command to other procedures. Moving this out of the loop would send the
                ' second and later items to usp_InsertPrilozenaIsprava.
                Komanda.CommandType = CommandType.StoredProcedure
                ' Updates one stored item, identified by its declaration number and RedniBroj.
                Komanda.CommandText = "usp_UpdateNaimenovanje"

                ' Removes the parameters left by the previous step, whichever procedure that step
                ' used.
                Komanda.Parameters.Clear()

                ' Uses the number carried by the item, not the header's. Items must already hold
                ' it, either from the first insert or from loading.
                Komanda.Parameters.Add("@BrojDeklaracije", SqlDbType.VarChar).Value = Naim.BrojDeklaracije
                ' Together with the number above, this is the item's identity. Nothing in this
                ' method renumbers items.
                Komanda.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = Naim.RedniBroj
                Komanda.Parameters.Add("@StopaCarine", SqlDbType.Money).Value = Naim.StopaCarine
                Komanda.Parameters.Add("@StopaPoreza", SqlDbType.Money).Value = Naim.StopaPoreza
                Komanda.Parameters.Add("@SifraAkciza", SqlDbType.VarChar).Value = Naim.SifraAkciza
                ' SpecifikacijaIsprava is not sent on update, unlike both insert paths.
                Komanda.Parameters.Add("@SpecifikacijaR44", SqlDbType.TinyInt).Value = Naim.SpecifikacijaR44
                Komanda.Parameters.Add("@RUB31P1", SqlDbType.Int).Value = Naim.RUB31P1
                Komanda.Parameters.Add("@RUB31P2", SqlDbType.NVarChar).Value = Naim.RUB31P2
                Komanda.Parameters.Add("@RUB31P3", SqlDbType.NText).Value = Naim.RUB31P3
                Komanda.Parameters.Add("@RUB31P4", SqlDbType.NText).Value = Naim.RUB31P4
                Komanda.Parameters.Add("@RUB33P1", SqlDbType.VarChar).Value = Naim.RUB33P1
                Komanda.Parameters.Add("@RUB33P2", SqlDbType.VarChar).Value = Naim.RUB33P2
                Komanda.Parameters.Add("@RUB33P3", SqlDbType.VarChar).Value = Naim.RUB33P3
                Komanda.Parameters.Add("@RUB33P4I", SqlDbType.VarChar).Value = Naim.RUB33P4I
                Komanda.Parameters.Add("@RUB33P4II", SqlDbType.VarChar).Value = Naim.RUB33P4II
                Komanda.Parameters.Add("@RUB33P5I", SqlDbType.VarChar).Value = Naim.RUB33P5I
                Komanda.Parameters.Add("@RUB33P5II", SqlDbType.VarChar).Value = Naim.RUB33P5II
                Komanda.Parameters.Add("@RUB34P1", SqlDbType.NVarChar).Value = Naim.RUB34P1
                Komanda.Parameters.Add("@RUB35P1", SqlDbType.Money).Value = Naim.RUB35P1
                Komanda.Parameters.Add("@RUB36P1", SqlDbType.NVarChar).Value = Naim.RUB36P1
                Komanda.Parameters.Add("@RUB37P1I", SqlDbType.NVarChar).Value = Naim.RUB37P1I
                Komanda.Parameters.Add("@RUB37P1II", SqlDbType.NVarChar).Value = Naim.RUB37P1II
                Komanda.Parameters.Add("@RUB37P2", SqlDbType.NVarChar).Value = Naim.RUB37P2
                Komanda.Parameters.Add("@RUB38P1", SqlDbType.Money).Value = Naim.RUB38P1
                Komanda.Parameters.Add("@RUB39P1", SqlDbType.NVarChar).Value = Naim.RUB39P1
                Komanda.Parameters.Add("@RUB39P2", SqlDbType.NVarChar).Value = Naim.RUB39P2
                Komanda.Parameters.Add("@RUB40P1", SqlDbType.VarChar).Value = Naim.RUB40P1
                Komanda.Parameters.Add("@RUB40P2", SqlDbType.VarChar).Value = Naim.RUB40P2
                Komanda.Parameters.Add("@RUB40P3", SqlDbType.VarChar).Value = Naim.RUB40P3
                Komanda.Parameters.Add("@RUB40P4", SqlDbType.VarChar).Value = Naim.RUB40P4
                Komanda.Parameters.Add("@RUB40P5", SqlDbType.Int).Value = Naim.RUB40P5
                Komanda.Parameters.Add("@RUB41P1", SqlDbType.Money).Value = Naim.RUB41P1
                Komanda.Parameters.Add("@RUB42P1", SqlDbType.Money).Value = Naim.RUB42P1
                Komanda.Parameters.Add("@RUB43P1", SqlDbType.Int).Value = Naim.RUB43P1
                Komanda.Parameters.Add("@RUB44P1", SqlDbType.NText).Value = Naim.RUB44P1
                Komanda.Parameters.Add("@RUB45P1", SqlDbType.Money).Value = Naim.RUB45P1
                Komanda.Parameters.Add("@RUB46P1", SqlDbType.Money).Value = Naim.RUB46P1
                Komanda.Parameters.Add("@RUB47P1", SqlDbType.NVarChar).Value = Naim.RUB47Ukupno
                ' SpecEUR and MRN come in the reverse order from the inserts. Binding by name
                ' makes the order irrelevant.
                Komanda.Parameters.Add("@SpecEUR", SqlDbType.TinyInt).Value = Naim.SpecEUR
                Komanda.Parameters.Add("@MRN", SqlDbType.NVarChar).Value = Naim.MRN

                ' No Izmena is sent for items in this path.
                Komanda.ExecuteNonQuery()

                ' Snimanje tabele Obracun dazbina
                For Each Obracun In Naim.Obracuni
                    Komanda.CommandType = CommandType.StoredProcedure
                    ' Every calculation goes through the update procedure, including one added to
                    ' an item since it was last saved.
                    Komanda.CommandText = "usp_UpdateObracunDazbina"
                    Komanda.Parameters.Clear()

                    ' The calculation's own declaration number, set by the earlier insert or by
                    ' loading.
                    Komanda.Parameters.Add("@BrojDeklaracije", SqlDbType.VarChar).Value = Obracun.BrojDeklaracije
                    Komanda.Parameters.Add("@NaimRBr", SqlDbType.Int).Value = Obracun.NaimRBr
                    Komanda.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = Obracun.RedniBroj
                    Komanda.Parameters.Add("@Vrsta", SqlDbType.VarChar).Value = Obracun.Vrsta
                    Komanda.Parameters.Add("@Osnovica", SqlDbType.VarChar).Value = Obracun.Osnovica
                    Komanda.Parameters.Add("@Stopa", SqlDbType.VarChar).Value = Obracun.Stopa
                    Komanda.Parameters.Add("@Iznos", SqlDbType.VarChar).Value = Obracun.Iznos
                    Komanda.Parameters.Add("@NacinPlacanja", SqlDbType.VarChar).Value = Obracun.NacinPlacanja
                    Komanda.ExecuteNonQuery()

                Next

                ' Snimanje tabele Prilozene isprave
                For Each Isprava In Naim.PrilozeneIsprave
                    Komanda.CommandType = CommandType.StoredProcedure
                    ' Attached documents go through the insert procedure on update as well.
                    Komanda.CommandText = "usp_InsertPrilozenaIsprava"
                    ' Clearing drops the calculation parameters, so only document fields are sent.
                    Komanda.Parameters.Clear()

                    ' Taken from the document object. A document added after loading must already
                    ' carry the declaration number.
                    Komanda.Parameters.Add("@BrojDeklaracije", SqlDbType.VarChar).Value = Isprava.BrojDeklaracije
                    Komanda.Parameters.Add("@NaimRBr", SqlDbType.Int).Value = Isprava.NaimRBr
                    Komanda.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = Isprava.RedniBroj
                    Komanda.Parameters.Add("@Sifra", SqlDbType.VarChar).Value = Isprava.Sifra
                    Komanda.Parameters.Add("@S", SqlDbType.VarChar).Value = Isprava.Zbirni
                    Komanda.Parameters.Add("@OriginalDok", SqlDbType.NVarChar).Value = Isprava.OriginalDok
                    Komanda.Parameters.Add("@Iznos", SqlDbType.VarChar).Value = Isprava.Iznos
                    Komanda.Parameters.Add("@CI", SqlDbType.VarChar).Value = Isprava.CI
                    Komanda.Parameters.Add("@VrstaIsprave", SqlDbType.NVarChar).Value = Isprava.VrstaIsprave
                    Komanda.Parameters.Add("@BrojDok", SqlDbType.NVarChar).Value = Isprava.BrojDok
                    Komanda.Parameters.Add("@Godina", SqlDbType.VarChar).Value = Isprava.Godina
                    Komanda.Parameters.Add("@Proizvod", SqlDbType.NVarChar).Value = Isprava.Proizvod
                    Komanda.Parameters.Add("@Datum", SqlDbType.VarChar).Value = Isprava.Datum
                    Komanda.Parameters.Add("@PIB", SqlDbType.VarChar).Value = Isprava.PIB
                    ' NVarChar here, but VarChar in SnimiNovuDeklaraciju.
                    Komanda.Parameters.Add("@Valuta", SqlDbType.NVarChar).Value = Isprava.Valuta

                    ' One call per document, each inside the shared transaction.
                    Komanda.ExecuteNonQuery()
                Next
            Next

            ' Commits the header, the cleanup delete and all child rows together.
            Transakcija.Commit()

            ' Assigned after Commit, so a failed save leaves the object with the Izmena the
            ' database still holds.
            Deklaracija.Izmena = CType(PIzmena.Value, Byte())

        Catch Ex As Exception
            ' Transakcija is Nothing only when the failure came before BeginTransaction.
            If Transakcija IsNot Nothing Then Transakcija.Rollback()
            ' The message is joined with Source. The caught exception itself is not kept, only its
            ' InnerException.
            Throw New Exception(Ex.Message & ", " & Ex.Source, Ex.InnerException)
        Finally
            ' Disposes the single command used for every step.
            Komanda.Dispose()
            Konekcija.Close()
            Konekcija.Dispose()
        End Try

    End Sub

    ' Snimi Naimenovanje
    Public Sub InsertNaimenovanje(ByVal Naim As Logistic.Documents.clsNaimenovanje, ByVal Izmena As Byte())
        ' Adds one item with its calculations and documents in a transaction of its own. The
        ' declaration number comes from Naim and from each child object, so the caller must fill
        ' them. Izmena is the declaration's current value supplied by the caller.
        Dim Konekcija As New SqlConnection(ConnString)
        ' Three commands, one per kind of row. Each is enlisted in the same transaction before it
        ' runs.
        Dim KomandaNaimenovanje As New SqlCommand
        Dim KomandaObracunDazbina As New SqlCommand
        Dim KomandaPrilozeneIsprave As New SqlCommand
        Dim Obracun As Logistic.Documents.clsObracunDazbina
        Dim Isprava As Logistic.Documents.clsPrilozeneIsprave
        Dim Transakcija As SqlTransaction

        Try
            ' Snimanje Naimenovanja 

            KomandaNaimenovanje.CommandType = CommandType.StoredProcedure
            ' The same insert procedure and parameter set as in SnimiNovuDeklaraciju.
            KomandaNaimenovanje.CommandText = "usp_InsertNaimenovanje"
            ' Add appends, so the collection is cleared before filling it.
            KomandaNaimenovanje.Parameters.Clear()

            ' Taken from the item as given. SnimiNovuDeklaraciju, by contrast, first copies the
            ' header number into the item.
            KomandaNaimenovanje.Parameters.Add("@BrojDeklaracije", SqlDbType.VarChar).Value = Naim.BrojDeklaracije
            KomandaNaimenovanje.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = Naim.RedniBroj
            KomandaNaimenovanje.Parameters.Add("@StopaCarine", SqlDbType.Money).Value = Naim.StopaCarine
            KomandaNaimenovanje.Parameters.Add("@StopaPoreza", SqlDbType.Money).Value = Naim.StopaPoreza
            KomandaNaimenovanje.Parameters.Add("@SifraAkciza", SqlDbType.VarChar).Value = Naim.SifraAkciza
            KomandaNaimenovanje.Parameters.Add("@SpecifikacijaIsprava", SqlDbType.TinyInt).Value = Naim.SpecifikacijaIsprava
            KomandaNaimenovanje.Parameters.Add("@SpecifikacijaR44", SqlDbType.TinyInt).Value = Naim.SpecifikacijaR44
            KomandaNaimenovanje.Parameters.Add("@RUB31P1", SqlDbType.Int).Value = Naim.RUB31P1
            KomandaNaimenovanje.Parameters.Add("@RUB31P2", SqlDbType.NVarChar).Value = Naim.RUB31P2
            KomandaNaimenovanje.Parameters.Add("@RUB31P3", SqlDbType.NText).Value = Naim.RUB31P3
            KomandaNaimenovanje.Parameters.Add("@RUB31P4", SqlDbType.NText).Value = Naim.RUB31P4
            KomandaNaimenovanje.Parameters.Add("@RUB33P1", SqlDbType.VarChar).Value = Naim.RUB33P1
            KomandaNaimenovanje.Parameters.Add("@RUB33P2", SqlDbType.VarChar).Value = Naim.RUB33P2
            KomandaNaimenovanje.Parameters.Add("@RUB33P3", SqlDbType.VarChar).Value = Naim.RUB33P3
            KomandaNaimenovanje.Parameters.Add("@RUB33P4I", SqlDbType.VarChar).Value = Naim.RUB33P4I
            KomandaNaimenovanje.Parameters.Add("@RUB33P4II", SqlDbType.VarChar).Value = Naim.RUB33P4II
            KomandaNaimenovanje.Parameters.Add("@RUB33P5I", SqlDbType.VarChar).Value = Naim.RUB33P5I
            KomandaNaimenovanje.Parameters.Add("@RUB33P5II", SqlDbType.VarChar).Value = Naim.RUB33P5II
            KomandaNaimenovanje.Parameters.Add("@RUB34P1", SqlDbType.NVarChar).Value = Naim.RUB34P1
            KomandaNaimenovanje.Parameters.Add("@RUB35P1", SqlDbType.Money).Value = Naim.RUB35P1
            KomandaNaimenovanje.Parameters.Add("@RUB36P1", SqlDbType.NVarChar).Value = Naim.RUB36P1
            KomandaNaimenovanje.Parameters.Add("@RUB37P1I", SqlDbType.NVarChar).Value = Naim.RUB37P1I
            KomandaNaimenovanje.Parameters.Add("@RUB37P1II", SqlDbType.NVarChar).Value = Naim.RUB37P1II
            KomandaNaimenovanje.Parameters.Add("@RUB37P2", SqlDbType.NVarChar).Value = Naim.RUB37P2
            KomandaNaimenovanje.Parameters.Add("@RUB38P1", SqlDbType.Money).Value = Naim.RUB38P1
            KomandaNaimenovanje.Parameters.Add("@RUB39P1", SqlDbType.NVarChar).Value = Naim.RUB39P1
            KomandaNaimenovanje.Parameters.Add("@RUB39P2", SqlDbType.NVarChar).Value = Naim.RUB39P2
            KomandaNaimenovanje.Parameters.Add("@RUB40P1", SqlDbType.VarChar).Value = Naim.RUB40P1
            KomandaNaimenovanje.Parameters.Add("@RUB40P2", SqlDbType.VarChar).Value = Naim.RUB40P2
            KomandaNaimenovanje.Parameters.Add("@RUB40P3", SqlDbType.VarChar).Value = Naim.RUB40P3
            KomandaNaimenovanje.Parameters.Add("@RUB40P4", SqlDbType.VarChar).Value = Naim.RUB40P4
            KomandaNaimenovanje.Parameters.Add("@RUB40P5", SqlDbType.Int).Value = Naim.RUB40P5
            KomandaNaimenovanje.Parameters.Add("@RUB41P1", SqlDbType.Money).Value = Naim.RUB41P1
            KomandaNaimenovanje.Parameters.Add("@RUB42P1", SqlDbType.Money).Value = Naim.RUB42P1
            KomandaNaimenovanje.Parameters.Add("@RUB43P1", SqlDbType.Int).Value = Naim.RUB43P1
            KomandaNaimenovanje.Parameters.Add("@RUB44P1", SqlDbType.NText).Value = Naim.RUB44P1
            KomandaNaimenovanje.Parameters.Add("@RUB45P1", SqlDbType.Money).Value = Naim.RUB45P1
            KomandaNaimenovanje.Parameters.Add("@RUB46P1", SqlDbType.Money).Value = Naim.RUB46P1
            KomandaNaimenovanje.Parameters.Add("@RUB47P1", SqlDbType.NVarChar).Value = Naim.RUB47Ukupno
            KomandaNaimenovanje.Parameters.Add("@MRN", SqlDbType.NVarChar).Value = Naim.MRN
            KomandaNaimenovanje.Parameters.Add("@SpecEUR", SqlDbType.TinyInt).Value = Naim.SpecEUR
            ' Sent in only. This Sub returns nothing, so the caller's copy of Izmena is not
            ' refreshed here.
            KomandaNaimenovanje.Parameters.Add("@Izmena", SqlDbType.Timestamp).Value = Izmena

            ' Opened only after all item parameters are built, and inside the Try.
            Konekcija.Open()
            KomandaNaimenovanje.Connection = Konekcija
            Transakcija = Konekcija.BeginTransaction
            ' Enlisted before execution, as SqlClient requires while a local transaction is open.
            KomandaNaimenovanje.Transaction = Transakcija

            ' The item is inserted before its calculations and documents, all in the same
            ' transaction. A failure in any child row also removes the item.
            KomandaNaimenovanje.ExecuteNonQuery()

            ' Snimanje tabele Obracun dazbina
            For Each Obracun In Naim.Obracuni
                ' Set on every pass. This command serves only one procedure.
                KomandaObracunDazbina.CommandType = CommandType.StoredProcedure
                KomandaObracunDazbina.CommandText = "usp_InsertObracunDazbina"
                KomandaObracunDazbina.Parameters.Clear()

                ' Each calculation must carry the declaration number itself. Nothing here copies
                ' it from Naim.
                KomandaObracunDazbina.Parameters.Add("@BrojDeklaracije", SqlDbType.VarChar).Value = Obracun.BrojDeklaracije
                KomandaObracunDazbina.Parameters.Add("@NaimRBr", SqlDbType.Int).Value = Obracun.NaimRBr
                KomandaObracunDazbina.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = Obracun.RedniBroj
                KomandaObracunDazbina.Parameters.Add("@Vrsta", SqlDbType.VarChar).Value = Obracun.Vrsta
                KomandaObracunDazbina.Parameters.Add("@Osnovica", SqlDbType.VarChar).Value = Obracun.Osnovica
                KomandaObracunDazbina.Parameters.Add("@Stopa", SqlDbType.VarChar).Value = Obracun.Stopa
                KomandaObracunDazbina.Parameters.Add("@Iznos", SqlDbType.VarChar).Value = Obracun.Iznos
                KomandaObracunDazbina.Parameters.Add("@NacinPlacanja", SqlDbType.VarChar).Value = Obracun.NacinPlacanja
                KomandaObracunDazbina.Connection = Konekcija
                KomandaObracunDazbina.Transaction = Transakcija
                ' Executes inside the item's transaction.
                KomandaObracunDazbina.ExecuteNonQuery()

            Next

            ' Snimanje tabele Prilozene isprave
            For Each Isprava In Naim.PrilozeneIsprave
                KomandaPrilozeneIsprave.CommandType = CommandType.StoredProcedure
                KomandaPrilozeneIsprave.CommandText = "usp_InsertPrilozenaIsprava"
                KomandaPrilozeneIsprave.Parameters.Clear()

                ' Each document must also carry the declaration number. Nothing here copies it
                ' from Naim.
                KomandaPrilozeneIsprave.Parameters.Add("@BrojDeklaracije", SqlDbType.VarChar).Value = Isprava.BrojDeklaracije
                KomandaPrilozeneIsprave.Parameters.Add("@NaimRBr", SqlDbType.Int).Value = Isprava.NaimRBr
                KomandaPrilozeneIsprave.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = Isprava.RedniBroj
                KomandaPrilozeneIsprave.Parameters.Add("@Sifra", SqlDbType.VarChar).Value = Isprava.Sifra
                KomandaPrilozeneIsprave.Parameters.Add("@S", SqlDbType.VarChar).Value = Isprava.Zbirni
                KomandaPrilozeneIsprave.Parameters.Add("@OriginalDok", SqlDbType.NVarChar).Value = Isprava.OriginalDok
                KomandaPrilozeneIsprave.Parameters.Add("@Iznos", SqlDbType.VarChar).Value = Isprava.Iznos
                KomandaPrilozeneIsprave.Parameters.Add("@CI", SqlDbType.VarChar).Value = Isprava.CI
                KomandaPrilozeneIsprave.Parameters.Add("@VrstaIsprave", SqlDbType.NVarChar).Value = Isprava.VrstaIsprave
                KomandaPrilozeneIsprave.Parameters.Add("@BrojDok", SqlDbType.NVarChar).Value = Isprava.BrojDok
                KomandaPrilozeneIsprave.Parameters.Add("@Godina", SqlDbType.VarChar).Value = Isprava.Godina
                KomandaPrilozeneIsprave.Parameters.Add("@Proizvod", SqlDbType.NVarChar).Value = Isprava.Proizvod
                KomandaPrilozeneIsprave.Parameters.Add("@Datum", SqlDbType.VarChar).Value = Isprava.Datum
                KomandaPrilozeneIsprave.Parameters.Add("@PIB", SqlDbType.VarChar).Value = Isprava.PIB
                ' Valuta comes last and as NVarChar, matching the update path.
                KomandaPrilozeneIsprave.Parameters.Add("@Valuta", SqlDbType.NVarChar).Value = Isprava.Valuta

                KomandaPrilozeneIsprave.Connection = Konekcija
                KomandaPrilozeneIsprave.Transaction = Transakcija
                KomandaPrilozeneIsprave.ExecuteNonQuery()

            Next
            ' Commits the item together with all its child rows.
            Transakcija.Commit()

        Catch Ex As Exception
            ' Transakcija is Nothing only if Open or BeginTransaction failed.
            If Transakcija IsNot Nothing Then Transakcija.Rollback()
            ' Only Message, Source and the InnerException reach the caller.
            Throw New Exception(Ex.Message & ", " & Ex.Source, Ex.InnerException)
        Finally
            ' All three commands are disposed, whether or not their loops ran.
            KomandaNaimenovanje.Dispose()
            KomandaObracunDazbina.Dispose()
            KomandaPrilozeneIsprave.Dispose()
            Konekcija.Close()
            Konekcija.Dispose()
        End Try

    End Sub

    Public Sub ObrisiNaimenovanje(ByVal Naim As Logistic.Documents.clsNaimenovanje, ByVal Izmena As Byte())
        ' Deletes one item identified by declaration number and item number. Izmena is the
        ' caller's current value for the declaration.
        Dim Konekcija As New SqlConnection(ConnString)
        Dim Komanda As New SqlCommand
        ' Nothing until BeginTransaction succeeds. The Catch tests for that.
        Dim Transakcija As SqlTransaction

        Try
            ' Brisanje Naimenovanja
            Komanda.CommandType = CommandType.StoredProcedure
            ' Only the item's identity and Izmena are sent. Any removal of its calculations or
            ' documents is left to usp_ObrisiNaimenovanje.
            Komanda.CommandText = "usp_ObrisiNaimenovanje"
            Komanda.Parameters.Clear()

            ' The size 14 matches the size of the number generated on insert.
            Komanda.Parameters.Add("@BrojDeklaracije", SqlDbType.VarChar, 14).Value = Naim.BrojDeklaracije
            ' Together with the declaration number, this identifies the item.
            Komanda.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = Naim.RedniBroj
            ' Sent in only. The value after the delete is not returned to the caller.
            Komanda.Parameters.Add("@Izmena", SqlDbType.Timestamp).Value = Izmena

            ' Inside the Try, so a failed Open is wrapped like any other failure.
            Konekcija.Open()

            Komanda.Connection = Konekcija

            Transakcija = Konekcija.BeginTransaction
            ' A single procedure call, still run in an explicit transaction so that a failure
            ' inside it is rolled back here.
            Komanda.Transaction = Transakcija

            Komanda.ExecuteNonQuery()

            ' Reached only when the procedure raised no error. Affected rows are not counted.
            Transakcija.Commit()

        Catch Ex As Exception
            If Transakcija IsNot Nothing Then Transakcija.Rollback()
            Throw New Exception(Ex.Message & ", " & Ex.Source, Ex.InnerException)
        Finally
            ' Runs after both the Commit and the rethrow.
            Komanda.Dispose()
            Konekcija.Close()
            Konekcija.Dispose()
        End Try

    End Sub

    ' Takodje brise i obracun dazbina i prilozene isprave
    Public Sub ObrisiIspravu(ByVal RedniBroj As Integer, ByVal BrojDeklaracije As String, ByVal BrojNaimenovanja As Integer)
        ' Deletes one attached document of one item, in its own transaction.
        Dim Konekcija As New SqlConnection(ConnString)
        Dim Komanda As New SqlCommand
        Dim Transakcija As SqlTransaction

        Try
            ' Brisanje ispravce
            Komanda.CommandType = CommandType.StoredProcedure
            ' Removes one document row, identified by the three arguments together.
            Komanda.CommandText = "usp_ObrisiIspravu"
            Komanda.Parameters.Clear()
            ' The document's own number within its item.
            Komanda.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = RedniBroj
            ' Size 14, the same as in ObrisiNaimenovanje.
            Komanda.Parameters.Add("@BrojDeklaracije", SqlDbType.VarChar, 14).Value = BrojDeklaracije
            ' Argument and parameter names differ here: BrojNaimenovanja is sent as
            ' @RedniBrojNaimenovanja.
            Komanda.Parameters.Add("@RedniBrojNaimenovanja", SqlDbType.Int).Value = BrojNaimenovanja

            Konekcija.Open()

            Komanda.Connection = Konekcija

            Transakcija = Konekcija.BeginTransaction
            Komanda.Transaction = Transakcija

            ' Affected rows are not checked, so a document that does not exist is not reported.
            Komanda.ExecuteNonQuery()

            Transakcija.Commit()

        Catch Ex As Exception
            ' Transakcija is Nothing only when the failure came before BeginTransaction.
            If Transakcija IsNot Nothing Then Transakcija.Rollback()
            Throw New Exception(Ex.Message & ", " & Ex.Source, Ex.InnerException)
        Finally
            Komanda.Dispose()
            Konekcija.Close()
            Konekcija.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Stores the control number without a transaction, then returns the row's Izmena so the caller
    ''' can keep its copy current. If no row matches, nothing is updated and Nothing is returned.
    ''' </summary>
    Public Function SnimiBrojKontrolnikZaJCI(brojDokumenta As String, brojKontrolnik As String) As Byte()
        Dim konekcija As New SqlConnection(ConnString)
        Dim komanda As New SqlCommand
        Try
            ' A plain UPDATE of one column on one declaration row.
            komanda.CommandType = CommandType.Text
            komanda.CommandText = "UPDATE Deklaracija SET NAPBrojKontrolnik=@BrojKontrolnik WHERE BrojDokumenta = @BrojDokumenta"
            komanda.Parameters.Clear()
            ' VarChar without a size, so it is sized from the value.
            komanda.Parameters.Add("@BrojKontrolnik", SqlDbType.VarChar).Value = brojKontrolnik
            ' Size 24 here, while the other methods size the declaration number at 14. SqlClient
            ' cuts a longer input value to this size before sending it.
            komanda.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar, 24).Value = brojDokumenta
            ' Inside the Try, so a failed Open is wrapped.
            konekcija.Open()
            komanda.Connection = konekcija

            ' Without a transaction the UPDATE is committed as soon as it runs. A failure in the
            ' SELECT below does not undo it.
            komanda.ExecuteNonQuery()

            ' Reuses the same command and its @BrojDokumenta parameter. @BrojKontrolnik is still
            ' sent but is not referenced by this query.
            komanda.CommandText = "SELECT Izmena FROM Deklaracija WHERE BrojDokumenta = @BrojDokumenta"
            ' ExecuteScalar returns Nothing when the row is missing, and CType then yields Nothing
            ' rather than throwing.
            Return CType(komanda.ExecuteScalar(), Byte())

        Catch ex As Exception
            ' Message and Source are joined with a comma. Only the caught exception's
            ' InnerException is kept.
            Throw New Exception(ex.Message & ", " & ex.Source, ex.InnerException)
        Finally
            ' Runs on both paths. The Return above has already taken its value by then.
            komanda.Dispose()
            konekcija.Close()
            konekcija.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads the header and every item, calculation and document row of one declaration into a
    ''' single typed DataSet. An unknown number gives empty tables, not an exception.
    ''' </summary>
    Public Function OtvoriJCI(ByVal BrojDeklaracije As String) As DSDeklaracija
        Dim Konekcija As New SqlConnection(ConnString)
        Dim Komanda As New SqlCommand
        ' One adapter is reused for all four fills.
        Dim DA As New SqlDataAdapter
        ' Typed DataSet. Each Fill below goes into its own table.
        Dim DS As New DSDeklaracija

        ' Fill opens a closed connection itself and closes it again after each call, so there is
        ' no explicit Open.
        Komanda.Connection = Konekcija

        Try
            ' Zaglavlje
            Komanda.CommandText = "SELECT * FROM vDeklaracija WHERE BrojDokumenta = @BrojDokumenta"
            Komanda.Parameters.Clear()
            ' Created once and reused by the three child queries under the same name, although
            ' they filter on BrojDeklaracije.
            Komanda.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDeklaracije
            DA.SelectCommand = Komanda
            ' The connection is closed on entry, so Fill opens it, reads and closes it again.
            DA.Fill(DS.Deklaracija)

            ' Naimenovanje
            Komanda.CommandText = "SELECT * FROM DeklaracijaNaimenovanje WHERE BrojDeklaracije = @BrojDokumenta"
            DA.SelectCommand = Komanda
            ' One query per table, four round trips in all. The fills do not share a transaction.
            DA.Fill(DS.DeklaracijaNaimenovanje)

            ' Obracun Dazbina
            Komanda.CommandText = "SELECT * FROM DeklaracijaObracun WHERE BrojDeklaracije = @BrojDokumenta"
            DA.SelectCommand = Komanda
            DA.Fill(DS.DeklaracijaObracun)

            ' Prilozene Isprave
            Komanda.CommandText = "SELECT * FROM NaimPrilozeneIsprave WHERE BrojDeklaracije = @BrojDokumenta"
            DA.SelectCommand = Komanda
            DA.Fill(DS.NaimPrilozeneIsprave)

            ' Returned inside the Try. The Finally still runs first.
            Return DS

        Catch Ex As Exception
            ' Only the message and the InnerException pass on. Ex itself is not attached.
            Throw New Exception(Ex.Message, Ex.InnerException)
        Finally
            ' Fill has already closed the connection on success, and Close on a closed connection
            ' raises no error.
            Konekcija.Close()
            Konekcija.Dispose()
        End Try

    End Function

#Region "import"

#Region "RawDeklaracija"

    ''' <summary>
    ''' Loads only the header row of one declaration.
    ''' </summary>
    Public Function UsitajDeklaracijuZaglavlje(ByVal BrojDeklaracije As String) As DSDeklaracija.DeklaracijaDataTable

        ' Same pattern as the header step of OtvoriJCI.
        Dim Konekcija As New SqlConnection(ConnString)
        Dim Komanda As New SqlCommand
        Dim DA As New SqlDataAdapter
        ' A whole DataSet is built to supply one typed table. The returned table still belongs to
        ' it.
        Dim DS As New DSDeklaracija

        Komanda.Connection = Konekcija

        Try
            ' Zaglavlje
            Komanda.CommandText = "SELECT * FROM vDeklaracija WHERE BrojDokumenta = @BrojDokumenta"
            Komanda.Parameters.Clear()
            Komanda.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDeklaracije
            DA.SelectCommand = Komanda
            ' A single Fill, which opens and closes the connection itself.
            DA.Fill(DS.Deklaracija)

            ' The table keeps its link to DS through its DataSet property.
            Return DS.Deklaracija

        Catch Ex As Exception
            ' Only the message and the InnerException pass on.
            Throw New Exception(Ex.Message, Ex.InnerException)
        Finally
            Konekcija.Close()
            Konekcija.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Loads the header rows for a list of declaration numbers, each passed as its own parameter.
    ''' </summary>
    Public Function UsitajListuDeklaracijaZaglavlje(brojeviDeklaracija As String()) As DSDeklaracija.DeklaracijaDataTable

        ' No command yet. It is built inside the Try once the SQL text is known.
        Dim Konekcija As New SqlConnection(ConnString)
        Dim DA As New SqlDataAdapter
        Dim DS As New DSDeklaracija

        ' A Nothing array fails in the Select below with ArgumentNullException, and the Catch
        ' turns that into a plain Exception with the same message. SQL Server accepts at most 2100
        ' parameters per request, which bounds the array length.
        Try
            ' {0} is replaced with the WHERE clause built below, or with nothing.
            Dim sqlStr = <![CDATA[SELECT * FROM vDeklaracija {0}]]>.Value
            ' Parameter names come from the array index. Example: three numbers give
            ' @BrojDeklaracije0, @BrojDeklaracije1 and @BrojDeklaracije2.
            Dim paramNames = brojeviDeklaracija.Select(Function(s, i) "@BrojDeklaracije" & i.ToString()).ToArray()
            ' An empty array produces no WHERE clause, so the query is not filtered at all.
            Dim whereStr As String = If(brojeviDeklaracija.Length > 0, String.Format("WHERE BrojDokumenta IN ({0})", String.Join(",", paramNames)), "")
            ' Example: two numbers give "SELECT * FROM vDeklaracija WHERE BrojDokumenta IN
            ' (@BrojDeklaracije0,@BrojDeklaracije1)". Only names go into the text, never the
            ' values.
            Dim komanda = New SqlCommand(String.Format(sqlStr, whereStr))
            ' Left closed. Fill opens and closes it.
            komanda.Connection = Konekcija
            ' Uses the same index as the name list, so name i always carries value i.
            For i = 0 To brojeviDeklaracija.Length - 1
                ' AddWithValue infers the type from the String value, so these go out as NVarChar.
                komanda.Parameters.AddWithValue(paramNames(i), brojeviDeklaracija(i))
            Next
            DA.SelectCommand = komanda
            ' Duplicate numbers in the array still match each row only once, because IN tests
            ' membership.
            DA.Fill(DS.Deklaracija)
            ' Returned inside the Try, after the Finally has run.
            Return DS.Deklaracija
        Catch Ex As Exception
            ' Only the message and the InnerException pass on.
            Throw New Exception(Ex.Message, Ex.InnerException)
        Finally
            Konekcija.Close()
            Konekcija.Dispose()
        End Try
    End Function

#End Region

#Region "Specifikacija vozila i prikolica"

    ''' <summary>
    ''' Fill opens and closes the connection on its own. A number with no rows gives an empty table.
    ''' </summary>
    Public Function UcitajSpecifikacijuVozila(ByVal BrojDeklaracije As String) As DSSpecifikacijaVozila
        Dim DSSpecifikacijaVozila As New DSSpecifikacijaVozila
        Dim DA As New SqlDataAdapter
        Dim Konekcija As New SqlConnection(ConnString)
        ' The command type stays at its default, Text.
        Dim Komanda As New SqlCommand

        Komanda.Connection = Konekcija
        ' Returns every vehicle row of the declaration, in whatever order the server gives.
        Komanda.CommandText = "SELECT * FROM SpecifikacijaVozila WHERE BrojDeklaracije=@BrojDeklaracije"
        Komanda.Parameters.Clear()
        Komanda.Parameters.Add("@BrojDeklaracije", SqlDbType.VarChar).Value = BrojDeklaracije
        DA.SelectCommand = Komanda
        ' There is no Try here, so an exception from Fill reaches the caller unwrapped, unlike
        ' most methods in this class.
        DA.Fill(DSSpecifikacijaVozila.SpecifikacijaVozila)

        ' Reached only when Fill succeeds.
        Konekcija.Close()

        Return DSSpecifikacijaVozila

    End Function

    ''' <summary>
    ''' Saves each row through usp_SnimiSpecifikacijaVozila in one transaction. The BrojDeklaracije
    ''' argument is used for every row instead of the row's own value.
    ''' </summary>
    Public Sub SnimiSpecifikacijuVozila(ByVal BrojDeklaracije As String, ByVal objDS As DSSpecifikacijaVozila)
        Dim Konekcija As New SqlConnection(ConnString)
        Dim Komanda As New SqlCommand
        Dim Transakcija As SqlTransaction

        ' Open and BeginTransaction run before the Try, so a failure there reaches the caller
        ' unwrapped.
        Konekcija.Open()
        ' The transaction exists before the Try starts, so the Catch can roll back without a
        ' Nothing check.
        Transakcija = Konekcija.BeginTransaction
        Komanda.Connection = Konekcija
        ' Set once. The same command and transaction serve every row.
        Komanda.Transaction = Transakcija

        Try
            Komanda.CommandType = CommandType.StoredProcedure
            ' Called once per row. Type and text stay fixed for the whole loop.
            Komanda.CommandText = "usp_SnimiSpecifikacijaVozila"
            ' Reading a column of a row in the Deleted state throws, so the table must hold no
            ' deleted rows when it is passed here.
            For Each Stavka As DSSpecifikacijaVozila.SpecifikacijaVozilaRow In objDS.SpecifikacijaVozila.Rows
                ' Cleared for each row, because Add appends.
                Komanda.Parameters.Clear()
                Komanda.Parameters.Add("@BrojDeklaracije", SqlDbType.VarChar).Value = BrojDeklaracije
                ' Typed row properties throw a StrongTypingException when the column holds DBNull,
                ' so these columns need a value in every row.
                Komanda.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = Stavka.RedniBroj
                Komanda.Parameters.Add("@RegBroj", SqlDbType.NVarChar).Value = Stavka.RegBroj
                Komanda.Parameters.Add("@RegBrojPrikolice", SqlDbType.NVarChar).Value = Stavka.RegBrojPrikolice
                Komanda.Parameters.Add("@Zemlja", SqlDbType.NVarChar).Value = Stavka.Zemlja

                ' One call per row, all inside the shared transaction.
                Komanda.ExecuteNonQuery()
            Next

            ' No AcceptChanges here, so after a successful save the rows keep their Added or
            ' Modified states.
            Transakcija.Commit()

        Catch Ex As Exception
            ' Undoes every row saved so far in this call.
            Transakcija.Rollback()
            ' Only the message passes on.
            Throw New Exception(Ex.Message)
        Finally
            Konekcija.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Deletes one vehicle row by declaration number and row number.
    ''' </summary>
    Public Sub ObrisiStavkuSpecifikacijeVozila(ByVal BrojDeklaracije As String, ByVal RedniBroj As Integer)
        Dim Konekcija As New SqlConnection(ConnString)
        Dim Komanda As New SqlCommand
        Dim Transakcija As SqlTransaction

        ' Opened before the Try, as in SnimiSpecifikacijuVozila.
        Konekcija.Open()
        Transakcija = Konekcija.BeginTransaction
        Komanda.Connection = Konekcija
        Komanda.Transaction = Transakcija

        Try
            Komanda.CommandType = CommandType.StoredProcedure
            ' Removes one vehicle row.
            Komanda.CommandText = "usp_ObrisiSpecifikacijuVozila"
            Komanda.Parameters.Clear()
            Komanda.Parameters.Add("@BrojDeklaracije", SqlDbType.VarChar).Value = BrojDeklaracije
            ' Together with the declaration number, this identifies the row.
            Komanda.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = RedniBroj

            ' Affected rows are not checked, so a row that does not exist is not reported.
            Komanda.ExecuteNonQuery()

            Transakcija.Commit()

        Catch Ex As Exception
            ' Transakcija always exists here, because it was started before the Try.
            Transakcija.Rollback()
            Throw New Exception(Ex.Message)
        Finally
            Konekcija.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Deletes every vehicle row of the declaration.
    ''' </summary>
    Public Sub ObrisiSpecifikacijuVozila(ByVal BrojDeklaracije As String)
        Dim Konekcija As New SqlConnection(ConnString)
        Dim Komanda As New SqlCommand
        Dim Transakcija As SqlTransaction

        Konekcija.Open()
        Transakcija = Konekcija.BeginTransaction
        Komanda.Connection = Konekcija
        Komanda.Transaction = Transakcija

        Try
            Komanda.CommandType = CommandType.Text
            ' Plain DELETE of every row for the number. Zero matching rows is not reported.
            Komanda.CommandText = "DELETE SpecifikacijaVozila WHERE BrojDeklaracije = @BrojDeklaracije"
            Komanda.Parameters.Clear()
            Komanda.Parameters.Add("@BrojDeklaracije", SqlDbType.VarChar).Value = BrojDeklaracije

            Komanda.ExecuteNonQuery()

            ' Only after this Commit are the removed rows gone for other connections.
            Transakcija.Commit()

        Catch Ex As Exception
            Transakcija.Rollback()
            Throw New Exception(Ex.Message)
        Finally
            Konekcija.Close()
        End Try
    End Sub

#End Region

#Region "Specifikacija isparava - da i ne zavisi od naimenovanja"

    ''' <summary>
    ''' Loads the document specification rows of one item of one declaration.
    ''' </summary>
    Public Function UcitajSpecifikacijuIsprava(ByVal BrojDeklaracije As String, ByVal BrojNaimenovanja As Integer) As DSSpecifikacijaIsprava
        Dim DSSpecifikacijaIsprava As New DSSpecifikacijaIsprava
        Dim DA As New SqlDataAdapter
        Dim Konekcija As New SqlConnection(ConnString)
        Dim Komanda As New SqlCommand

        Komanda.Connection = Konekcija
        ' Filters by declaration and item together, so other items' rows are not returned.
        Komanda.CommandText = "SELECT * FROM SpecifikacijaIsprava WHERE BrojDeklaracije=@BrojDeklaracije AND RBNaimenovanje=@RBNaimenovanje"
        Komanda.Parameters.Clear()
        Komanda.Parameters.Add("@BrojDeklaracije", SqlDbType.VarChar).Value = BrojDeklaracije
        Komanda.Parameters.Add("@RBNaimenovanje", SqlDbType.Int).Value = BrojNaimenovanja
        DA.SelectCommand = Komanda
        ' There is no Try, so a Fill error reaches the caller unwrapped.
        DA.Fill(DSSpecifikacijaIsprava.SpecifikacijaIsprava)

        ' Reached only when Fill succeeds.
        Konekcija.Close()

        Return DSSpecifikacijaIsprava

    End Function

    ''' <summary>
    ''' Saves each row through usp_SnimiSpecifikacijuIsprava in one transaction. Unlike the vehicle
    ''' version, every row carries its own declaration and item numbers.
    ''' </summary>
    Public Sub SnimiSpecifikacijuIsprava(objDS As DSSpecifikacijaIsprava)
        Dim Konekcija As New SqlConnection(ConnString)
        Dim Komanda As New SqlCommand
        Dim Transakcija As SqlTransaction

        Konekcija.Open()
        ' Started before the Try, so the Catch can roll back without a Nothing check.
        Transakcija = Konekcija.BeginTransaction
        Komanda.Connection = Konekcija
        Komanda.Transaction = Transakcija

        Try
            Komanda.CommandType = CommandType.StoredProcedure
            ' Called once per row. Type and text stay fixed for the whole loop.
            Komanda.CommandText = "usp_SnimiSpecifikacijuIsprava"

            ' Rows in the Deleted state cannot be read, so the table must not contain any.
            For Each Stavka In objDS.SpecifikacijaIsprava
                ' Cleared for each row, because Add appends.
                Komanda.Parameters.Clear()
                ' Each row's own declaration number, so one call can save rows of several
                ' declarations.
                Komanda.Parameters.Add("@BrojDeklaracije", SqlDbType.VarChar).Value = Stavka.BrojDeklaracije
                ' As with vehicles, a DBNull in any of these typed columns throws a
                ' StrongTypingException.
                Komanda.Parameters.Add("@RBNaimenovanje", SqlDbType.Int).Value = Stavka.RBNaimenovanje
                Komanda.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = Stavka.RedniBroj
                Komanda.Parameters.Add("@CarinskaIspostava", SqlDbType.VarChar).Value = Stavka.CarinskaIspostava
                Komanda.Parameters.Add("@VrstaIsprave", SqlDbType.VarChar).Value = Stavka.VrstaIsprave
                Komanda.Parameters.Add("@BrojIsprave", SqlDbType.VarChar).Value = Stavka.BrojIsprave
                Komanda.Parameters.Add("@Godina", SqlDbType.VarChar).Value = Stavka.Godina
                Komanda.Parameters.Add("@Naimenovanje", SqlDbType.Int).Value = Stavka.Naimenovanje
                ' Sent as Decimal. The property value is passed as it is.
                Komanda.Parameters.Add("@BrutoMasa", SqlDbType.Decimal).Value = Stavka.BrutoMasa
                Komanda.Parameters.Add("@BrojKoleta", SqlDbType.Int).Value = Stavka.BrojKoleta
                Komanda.Parameters.Add("@MRN", SqlDbType.VarChar).Value = Stavka.MRN

                ' One call per row, all inside the shared transaction.
                Komanda.ExecuteNonQuery()
            Next

            Transakcija.Commit()
            ' Called only after Commit. On failure the rows keep their states, and the same
            ' DataSet can be saved again.
            objDS.SpecifikacijaIsprava.AcceptChanges()
        Catch Ex As Exception
            ' Undoes every row saved so far in this call.
            Transakcija.Rollback()
            ' Only the message passes on.
            Throw New Exception(Ex.Message)
        Finally
            Konekcija.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Deletes one document specification row of one item.
    ''' </summary>
    Public Sub ObrisiSpecifikacijuIsprava(ByVal BrojDeklaracije As String, ByVal RBNaimenovanje As Integer, ByVal RedniBroj As Integer)
        Dim Konekcija As New SqlConnection(ConnString)
        Dim Komanda As New SqlCommand
        Dim Transakcija As SqlTransaction

        Konekcija.Open()
        Transakcija = Konekcija.BeginTransaction
        Komanda.Connection = Konekcija
        Komanda.Transaction = Transakcija

        Try
            Komanda.CommandType = CommandType.StoredProcedure
            ' Removes one specification row of one item.
            Komanda.CommandText = "usp_ObrisiSpecifikacijuIsprava"
            Komanda.Parameters.Clear()
            Komanda.Parameters.Add("@BrojDeklaracije", SqlDbType.VarChar).Value = BrojDeklaracije
            Komanda.Parameters.Add("@RBNaimenovanje", SqlDbType.Int).Value = RBNaimenovanje
            ' Declaration, item and row number together identify the row.
            Komanda.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = RedniBroj

            ' Affected rows are not checked, so a missing row is not reported.
            Komanda.ExecuteNonQuery()

            Transakcija.Commit()

        Catch Ex As Exception
            Transakcija.Rollback()
            Throw New Exception(Ex.Message)
        Finally
            Konekcija.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Deletes every document specification row of one item.
    ''' </summary>
    Public Sub ObrisiSpecifikacijuIspravaZaNaimenovanje(ByVal BrojDeklaracije As String, ByVal RBNaimenovanje As Integer)
        Dim Konekcija As New SqlConnection(ConnString)
        Dim Komanda As New SqlCommand
        Dim Transakcija As SqlTransaction

        Konekcija.Open()
        Transakcija = Konekcija.BeginTransaction
        Komanda.Connection = Konekcija
        Komanda.Transaction = Transakcija

        Try
            Komanda.CommandType = CommandType.Text
            ' Removes every row of the given item and leaves other items of the same declaration
            ' alone.
            Komanda.CommandText = "DELETE SpecifikacijaIsprava WHERE BrojDeklaracije = @BrojDeklaracije AND RBNaimenovanje = @RBNaimenovanje"
            Komanda.Parameters.Clear()
            Komanda.Parameters.Add("@BrojDeklaracije", SqlDbType.VarChar).Value = BrojDeklaracije
            Komanda.Parameters.Add("@RBNaimenovanje", SqlDbType.Int).Value = RBNaimenovanje

            ' Zero matching rows is not reported.
            Komanda.ExecuteNonQuery()

            ' Commits the delete.
            Transakcija.Commit()

        Catch Ex As Exception
            Transakcija.Rollback()
            Throw New Exception(Ex.Message)
        Finally
            Konekcija.Close()
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Counts all declarations in the table, across every organisational unit and user.
    ''' </summary>
    Public Function VratiBrojDeklaracija() As Integer
        Dim Konekcija As New SqlConnection(ConnString)
        Dim Komanda As New SqlCommand

        ' COUNT(*) gives 0 for an empty table, so the result is never NULL and CInt always
        ' receives a number.
        Komanda.CommandText = "SELECT ISNULL(COUNT(*),0) FROM Deklaracija"

        Komanda.Connection = Konekcija

        ' Open is outside the Try, so a failed Open reaches the caller unwrapped.
        Konekcija.Open()

        Try
            ' ExecuteScalar returns the count as a boxed Integer, and CInt unboxes it.
            Return CInt(Komanda.ExecuteScalar())
        Catch Ex As Exception
            ' Only the message passes on.
            Throw New Exception(Ex.Message)
        Finally
            Komanda.Dispose()
            Konekcija.Close()
            Konekcija.Dispose()
        End Try

    End Function

#End Region

#End Region

End Class
