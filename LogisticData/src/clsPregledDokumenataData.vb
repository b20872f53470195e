Imports System.Data.SqlClient
Imports Logistic.General

Public Class clsPregledDokumenataData

    ''' <summary>
    ''' Builds and runs one query against dbo.udf_Dokumentacija and returns the rows in the typed
    ''' vDokumentacija table, sorted by Broj. VrstaDokumentaID carries the selected codes. TipGrupe
    ''' decides which column those codes filter: the document kind itself, or the EPD, ERP, KC or
    ''' NAP status of documents of kinds 1 and 2. Rows are always limited to the DatumOD to DatumDO
    ''' range, and an optional caller-supplied SQL condition can be added.
    ''' </summary>
    Public Function UcitajDokumenta(ByVal VrstaDokumentaID As ArrayList, ByVal TipGrupe As Integer, ByVal DatumOD As Date, ByVal DatumDO As Date, _
                                    ByVal VrstaDatuma As Integer, ByVal Filter As String) As DSDokumentacija.vDokumentacijaDataTable


        Dim Conn As New SqlConnection(GeneralFunctions.ConnString)
        Dim Comm As New SqlCommand
        Dim Adapter As New SqlDataAdapter
        Dim Dokumentacija As New DSDokumentacija

        Comm.Connection = Conn

        Dim uslov As String
        Dim ArrayVrsta As String
        Dim Vrsta As Integer

        ' Each ArrayList element is converted to Integer by the loop variable and written out as
        ' text followed by a comma. For example, elements 3 and 7 become "3,7,".
        For Each Vrsta In VrstaDokumentaID

            ArrayVrsta &= Vrsta.ToString & ","
        Next

        ' Removes the one trailing comma left by the loop, so "3,7," becomes "3,7". The result is
        ' inserted directly into an SQL IN list, so it must contain only comma-separated numbers.
        If ArrayVrsta.EndsWith(",") Then
            ArrayVrsta = ArrayVrsta.Substring(0, ArrayVrsta.Length - 1)
        End If

        ' The date condition is shared by every TipGrupe branch. It refers to parameters that are
        ' added only after the command text is complete.
        uslov = "Datum BETWEEN @DatumOD AND @DatumDO"


        Try

            ' @VrstaDatuma is the argument passed to the table-valued function, so it is applied
            ' inside the function before the WHERE clause filters the function's output.
            Comm.CommandText = "SELECT * FROM dbo.udf_Dokumentacija(@VrstaDatuma) "

            ' Each case appends a full WHERE clause. Case 1 matches the codes against
            ' VrstaDokumentaID. Cases 2 to 5 fix the document kind to 1 or 2 and match the same
            ' codes against a status column instead.
            Select Case TipGrupe

                Case 1 'Dokumenti
                    ' With TipGrupe 1 and codes "3,7", the text becomes "... WHERE
                    ' VrstaDokumentaID IN (3,7) And Datum BETWEEN @DatumOD AND @DatumDO".
                    Comm.CommandText &= "WHERE VrstaDokumentaID IN (" & ArrayVrsta & ") And " & uslov
                Case 2 'EPD Statusi
                    Comm.CommandText &= "WHERE VrstaDokumentaID IN (1,2) And EPDStatus IN (" & ArrayVrsta & ")And " & uslov
                Case 3 'ERP Statusi
                    Comm.CommandText &= "WHERE VrstaDokumentaID IN (1,2) And ERPStatus IN (" & ArrayVrsta & ")And " & uslov
                Case 4 'KC Statuse
                    Comm.CommandText &= "WHERE VrstaDokumentaID IN (1,2) And KCStatus IN (" & ArrayVrsta & ") And " & uslov
                Case 5 'NAP Statusi
                    Comm.CommandText &= "WHERE VrstaDokumentaID IN (1,2) And NAPStatus IN (" & ArrayVrsta & ") And " & uslov
            End Select


            ' Filter is appended as raw SQL after an AND. It must be a complete boolean expression
            ' using column names of the function's output. A blank or whitespace-only Filter adds
            ' nothing.
            If Filter.Trim <> "" Then
                Comm.CommandText &= " AND " & Filter
            End If

            Comm.CommandText &= " ORDER BY Broj"

            ' The command is created fresh inside this method, so clearing leaves it empty before
            ' the three parameters are named exactly as the text refers to them.
            Comm.Parameters.Clear()
            Comm.Parameters.Add("@DatumOD", SqlDbType.DateTime).Value = DatumOD
            ' The end date is pushed to the last second of its day so BETWEEN includes the whole
            ' day. A DatumDO with any time of day, for example 14:30, becomes that same day at
            ' 23:59:59. The value is built as text and converted to DateTime by the parameter.
            Comm.Parameters.Add("@DatumDO", SqlDbType.DateTime).Value = DatumDO.Date & " 23:59:59"
            Comm.Parameters.Add("@VrstaDatuma", SqlDbType.Int).Value = VrstaDatuma

            Adapter.SelectCommand = Comm
            ' Fill opens the closed connection itself and closes it again, which is why this
            ' method never calls Conn.Open.
            Adapter.Fill(Dokumentacija.vDokumentacija)

            Return Dokumentacija.vDokumentacija

        Catch ex As Exception
            ' Callers receive a plain Exception with the original message and the original's inner
            ' exception, not the original exception object or its type.
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            ' Runs on both success and failure. The table already returned to the caller stays
            ' usable after the connection is released.
            Conn.Close()
            Conn.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Reads rows from the vDeklaracijaNAP view for one group code and the date range, optionally
    ''' narrowed by a caller-supplied SQL condition, and returns them sorted by Broj.
    ''' </summary>
    Public Function UcitajDeklaracijeNAP(ByVal grupaID As Integer, ByVal DatumOD As Date, ByVal DatumDO As Date, ByVal VrstaDatuma As Integer, ByVal Filter As String) As DSDeklaracijaNAP.vDeklaracijaNAPDataTable

        Dim Conn As New SqlConnection(GeneralFunctions.ConnString)
        Dim Comm As New SqlCommand
        Dim Adapter As New SqlDataAdapter
        Dim DeklaracijeNAP As New DSDeklaracijaNAP
        Comm.Connection = Conn


        Dim uslov As String

        ' Every grupaID branch ends with this date condition, so the date range always applies to
        ' the cases handled below.
        uslov = "Datum BETWEEN @DatumOD AND @DatumDO"


        Try

            Comm.CommandText = "SELECT * FROM vDeklaracijaNAP "


            ' Codes 1000 to 1002 take rows with BrojPollingPoruka equal to 0. Of these, 1001 also
            ' requires a NAPStatus of KONT-LG, KONT-OK or KONT, and 1002 requires PROS-LG, PROS-OK
            ' or PROS.
            Select Case grupaID

                Case 1000
                    Comm.CommandText &= "WHERE BrojPollingPoruka = 0  And " & uslov
                Case 1001
                    Comm.CommandText &= "WHERE NAPStatus IN ('KONT-LG','KONT-OK','KONT') And BrojPollingPoruka = 0  And " & uslov
                Case 1002
                    Comm.CommandText &= "WHERE NAPStatus IN ('PROS-LG','PROS-OK','PROS') And BrojPollingPoruka = 0  And " & uslov
                Case 1003
                    ' Codes 1003, 1004 and 1005 all produce the same condition: BrojPollingPoruka
                    ' greater than 0 within the date range.
                    Comm.CommandText &= "WHERE BrojPollingPoruka > 0  And " & uslov
                Case 1004
                    Comm.CommandText &= "WHERE BrojPollingPoruka > 0  And " & uslov
                Case 1005
                    Comm.CommandText &= "WHERE BrojPollingPoruka > 0  And " & uslov
            End Select

            ' As in UcitajDokumenta, Filter is joined with AND as raw SQL and skipped when blank.
            If Filter.Trim <> "" Then
                Comm.CommandText &= " AND " & Filter
            End If

            Comm.CommandText &= " ORDER BY Broj"

            Comm.Parameters.Clear()
            Comm.Parameters.Add("@DatumOD", SqlDbType.DateTime).Value = DatumOD
            ' The same end-of-day extension as in UcitajDokumenta. @VrstaDatuma is added as well,
            ' although the command text built above does not reference it.
            Comm.Parameters.Add("@DatumDO", SqlDbType.DateTime).Value = DatumDO.Date & " 23:59:59"
            Comm.Parameters.Add("@VrstaDatuma", SqlDbType.Int).Value = VrstaDatuma

            Adapter.SelectCommand = Comm
            Adapter.Fill(DeklaracijeNAP.vDeklaracijaNAP)

            Return DeklaracijeNAP.vDeklaracijaNAP

        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            Conn.Close()
            Conn.Dispose()

        End Try

    End Function

    Public Function UcitajIzvestajOsnova(ByVal strUpit As String, ByVal DatumOD As Date, ByVal DatumDO As Date) As DataTable

        Dim dt As New DataTable
        Dim da As New SqlDataAdapter
        Dim Conn As New SqlConnection(GeneralFunctions.ConnString)
        Dim Comm As New SqlCommand
        Comm.Connection = Conn

        da.SelectCommand = Comm

        Try

            ' The query text comes entirely from the caller, so its columns determine the columns
            ' of the returned table.
            Comm.CommandText = strUpit


            Comm.Parameters.Clear()

            Comm.Parameters.Add("@DatumOD", SqlDbType.DateTime).Value = DatumOD
            ' Converts the end date to text, appends 23:59:59 and converts it back with CDate.
            ' Both conversions use the current culture, and the result is the last second of
            ' DatumDO's day.
            Comm.Parameters.Add("@DatumDO", SqlDbType.DateTime).Value = CDate(CStr(DatumDO.Date) & " 23:59:59")

            da.Fill(dt)

            Return dt

        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            Conn.Close()
            Conn.Dispose()

        End Try

    End Function

    Public Function UcitajIzvestaj(ByVal strUpit As String, ByVal KriterijumVrednost As String, ByVal Postupak As String,
                                   ByVal DatumOD As Date, ByVal DatumDO As Date) As Integer

        Dim Ukupno As Integer
        Dim Conn As New SqlConnection(GeneralFunctions.ConnString)
        Dim Comm As New SqlCommand

        Comm.Connection = Conn


        Try

            Comm.CommandText = strUpit



            Comm.Parameters.Clear()
            Comm.Parameters.Add("@KriterijumVrednost", SqlDbType.NVarChar).Value = KriterijumVrednost
            Comm.Parameters.Add("@Postupak", SqlDbType.NVarChar).Value = Postupak
            Comm.Parameters.Add("@DatumOD", SqlDbType.DateTime).Value = DatumOD
            Comm.Parameters.Add("@DatumDO", SqlDbType.DateTime).Value = CDate(CStr(DatumDO.Date) & " 23:59:59")
            ' Unlike the Fill-based readers, ExecuteScalar needs an open connection, so it is
            ' opened explicitly here.
            Conn.Open()

            ' ExecuteScalar returns the first column of the first row. That Object is converted
            ' implicitly to Integer when it is assigned.
            Ukupno = Comm.ExecuteScalar()


            Return Ukupno

        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            Conn.Close()
            Conn.Dispose()

        End Try

    End Function


    Public Function UcitajPregledPrometa(ByVal strUpit As String, ByVal DatumOD As Date, ByVal DatumDO As Date, ByVal top As Integer, ByVal posao As Integer) As DataTable

        Dim dt As New DataTable
        Dim da As New SqlDataAdapter
        Dim Conn As New SqlConnection(GeneralFunctions.ConnString)
        Dim Comm As New SqlCommand
        Comm.Connection = Conn

        da.SelectCommand = Comm

        Try

            Comm.CommandText = strUpit



            Comm.Parameters.Clear()

            Comm.Parameters.Add("@DatumOD", SqlDbType.DateTime).Value = DatumOD
            Comm.Parameters.Add("@DatumDO", SqlDbType.DateTime).Value = CDate(CStr(DatumDO.Date) & " 23:59:59")
            ' Both extra parameters are always added as integers, whether or not the caller's
            ' query uses them.
            Comm.Parameters.Add("@Top", SqlDbType.Int).Value = top
            Comm.Parameters.Add("@Posao", SqlDbType.Int).Value = posao

            da.Fill(dt)

            Return dt

        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            Conn.Close()
            Conn.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Runs a caller-supplied query with no parameters and returns its rows. Any values must
    ''' already be written into strUpit.
    ''' </summary>
    Public Function UcitajSpecifikacijuIzvoz(ByVal strUpit As String) As DataTable

        Dim dt As New DataTable
        Dim da As New SqlDataAdapter
        Dim Conn As New SqlConnection(GeneralFunctions.ConnString)
        Dim Comm As New SqlCommand
        Comm.Connection = Conn

        da.SelectCommand = Comm

        Try

            Comm.CommandText = strUpit

            Comm.Parameters.Clear()
            da.Fill(dt)

            Return dt

        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            Conn.Close()
            Conn.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Loads every row of the VrstaDokumenta table into a new typed table. Its codes are the kind
    ''' identifiers that UcitajDokumenta and the note and delete methods work with.
    ''' </summary>
    Public Function DajVrsteDokumenata() As DSVrsteDokumenata.VrstaDokumentaDataTable

        Dim Conn As New SqlConnection(GeneralFunctions.ConnString)
        Dim Comm As New SqlCommand
        Dim Adapter As New SqlDataAdapter
        Dim VrsteDokumenata As New DSVrsteDokumenata
        Comm.Connection = Conn

        Try

            Comm.CommandText = "SELECT * FROM VrstaDokumenta"


            Adapter.SelectCommand = Comm
            Adapter.Fill(VrsteDokumenata.VrstaDokumenta)

            Return VrsteDokumenata.VrstaDokumenta

        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            Conn.Close()
            Conn.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' Returns the full list of document groups in the shape of the typed Grupe table, used to
    ''' build the group tree that supplies TipGrupe and the codes for the readers above.
    ''' </summary>
    Public Function DajGrupeDokumenata() As DSGrupePregled.GrupeDataTable

        Dim Conn As New SqlConnection(GeneralFunctions.ConnString)
        Dim Comm As New SqlCommand
        Dim Adapter As New SqlDataAdapter
        Dim dataset As New DSGrupePregled
        Comm.Connection = Conn

        Try

            ' The column aliases make the result match the typed table's column names, because
            ' Fill maps by name. VrstaDokumentaID is read as VrstaID, and the constant 0 fills the
            ' Dodavanje column for every row.
            Comm.CommandText = "SELECT GrupaID,Naziv,NadGrupaID,Brisanje,0 as Dodavanje,VrstaDokumentaID as VrstaID,TipGrupe FROM GrupeDokumenata"

            Adapter.SelectCommand = Comm
            Adapter.Fill(dataset.Grupe)

            Return dataset.Grupe

        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            Conn.Close()
            Conn.Dispose()

        End Try

    End Function


    ''' <summary>
    ''' Saves a note for one document by calling the usp_SnimiNapomenuZaDokument stored procedure
    ''' with the document number, its kind code and the note text, inside a transaction of its own.
    ''' </summary>
    Public Sub SnimiNapomenuZaDokument(ByVal BrojDokumenta As String, ByVal VrstaDokumentaID As Integer, ByVal Napomena As String)
        Dim Conn As New SqlConnection(GeneralFunctions.ConnString)
        Dim Comm As New SqlCommand
        Comm.CommandType = CommandType.StoredProcedure
        Comm.CommandText = "usp_SnimiNapomenuZaDokument"
        Dim Tran As SqlTransaction
        Try
            Conn.Open()
            Comm.Connection = Conn
            ' The transaction can only begin after Open succeeds. If Open throws, Tran is still
            ' Nothing and the rollback below is skipped.
            Tran = Conn.BeginTransaction()

            Comm.Parameters.Clear()

            Comm.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDokumenta
            Comm.Parameters.Add("@VrstaDokumentaID", SqlDbType.Int).Value = VrstaDokumentaID
            Comm.Parameters.Add("@Napomena", SqlDbType.NVarChar).Value = Napomena

            Comm.Transaction = Tran

            ' The procedure's work runs inside the transaction, so a failure partway through is
            ' rolled back, and Commit makes it permanent only after the call returns without
            ' error.
            Comm.ExecuteNonQuery()
            Tran.Commit()

        Catch ex As Exception
            ' This rethrow keeps only the message. Unlike the readers, it does not pass the inner
            ' exception on.
            If Tran IsNot Nothing Then Tran.Rollback()
            Throw New Exception(ex.Message)
        Finally
            Conn.Close()

        End Try

    End Sub
    ''' <summary>
    ''' The same transactional pattern as SnimiNapomenuZaDokument, calling usp_SnimiOpis with an
    ''' extra Pozicija value alongside the description.
    ''' </summary>
    Public Sub SnimiOpisZaDokument(ByVal BrojDokumenta As String, ByVal VrstaDokumentaID As Integer, ByVal Opis As String, ByVal Pozicija As String)
        Dim Conn As New SqlConnection(GeneralFunctions.ConnString)
        Dim Comm As New SqlCommand
        Comm.CommandType = CommandType.StoredProcedure
        Comm.CommandText = "usp_SnimiOpis"
        Dim Tran As SqlTransaction
        Try
            Conn.Open()
            Comm.Connection = Conn
            Tran = Conn.BeginTransaction()

            Comm.Parameters.Clear()

            Comm.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDokumenta
            Comm.Parameters.Add("@VrstaDokumentaID", SqlDbType.Int).Value = VrstaDokumentaID
            Comm.Parameters.Add("@Opis", SqlDbType.NVarChar).Value = Opis
            Comm.Parameters.Add("@Pozicija", SqlDbType.NVarChar).Value = Pozicija

            Comm.Transaction = Tran

            Comm.ExecuteNonQuery()
            Tran.Commit()

        Catch ex As Exception
            If Tran IsNot Nothing Then Tran.Rollback()
            Throw New Exception(ex.Message)
        Finally
            Conn.Close()

        End Try

    End Sub
    ''' <summary>
    ''' Sets KCDatum on the Deklaracija rows whose BrojDokumenta matches. If no row matches, the
    ''' update affects 0 rows and no error is raised.
    ''' </summary>
    Public Sub SnimiDatumZaKC(ByVal BrojDokumenta As String, ByVal KCDatum As Date)
        Dim Conn As New SqlConnection(GeneralFunctions.ConnString)
        Dim Comm As New SqlCommand

        ' A plain text UPDATE. CommandType stays at its default of Text, unlike the
        ' stored-procedure methods above.
        Comm.CommandText = "UPDATE Deklaracija SET KCDatum = @KCDatum WHERE BrojDokumenta=@BrojDokumenta"
        Dim Tran As SqlTransaction

        Try
            Conn.Open()

            Comm.Connection = Conn
            Tran = Conn.BeginTransaction()

            Comm.Parameters.Clear()

            Comm.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDokumenta
            Comm.Parameters.Add("@KCDatum", SqlDbType.DateTime).Value = KCDatum
            Comm.Transaction = Tran

            ' The affected-row count returned by ExecuteNonQuery is not checked.
            Comm.ExecuteNonQuery()
            Tran.Commit()

        Catch ex As Exception
            If Tran IsNot Nothing Then Tran.Rollback()
            Throw New Exception(ex.Message)
        Finally
            Conn.Close()

        End Try
    End Sub
    ''' <summary>
    ''' Updates Pozicija and Opis on the NalogSS rows with the given BrojNaloga, in its own
    ''' transaction. It uses the same rollback-and-rethrow handling as SnimiDatumZaKC.
    ''' </summary>
    Public Sub SnimiOpisZaNalogSS(ByVal BrojNaloga As String, ByVal Opis As String, ByVal Pozicija As String)
        Dim Conn As New SqlConnection(GeneralFunctions.ConnString)
        Dim Comm As New SqlCommand
        Comm.CommandText = "UPDATE NalogSS SET Pozicija=@Pozicija,Opis=@Opis WHERE BrojNaloga=@BrojNaloga"
        Dim Tran As SqlTransaction
        Try
            Conn.Open()
            Comm.Connection = Conn
            Tran = Conn.BeginTransaction()

            Comm.Parameters.Clear()

            Comm.Parameters.Add("@BrojNaloga", SqlDbType.VarChar).Value = BrojNaloga
            Comm.Parameters.Add("@Opis", SqlDbType.NVarChar).Value = Opis
            Comm.Parameters.Add("@Pozicija", SqlDbType.NVarChar).Value = Pozicija
            Comm.Transaction = Tran

            Comm.ExecuteNonQuery()
            Tran.Commit()

        Catch ex As Exception
            If Tran IsNot Nothing Then Tran.Rollback()
            Throw New Exception(ex.Message)
        Finally
            Conn.Close()

        End Try
    End Sub

    ''' <summary>
    ''' Deletes all Deklaracija rows with the given BrojDokumenta in a single-statement transaction.
    ''' The Obrisi methods below repeat this pattern for the other document tables.
    ''' </summary>
    Public Sub ObrisiDeklaraciju(ByVal BrojDokumenta As String)
        Dim Conn As New SqlClient.SqlConnection(GeneralFunctions.ConnString)
        Dim Comm As New SqlClient.SqlCommand
        Dim Tran As SqlTransaction
        Try
            Comm.CommandText = "DELETE Deklaracija WHERE BrojDokumenta=@BrojDokumenta"
            Comm.Parameters.Clear()
            Comm.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDokumenta
            Conn.Open()
            Comm.Connection = Conn
            ' The parameters are prepared before the connection opens. Only Open and the
            ' transaction start can leave Tran as Nothing.
            Tran = Conn.BeginTransaction
            Comm.Transaction = Tran

            Comm.ExecuteNonQuery()
            Tran.Commit()
        Catch ex As Exception
            ' The rethrown message has the source of the original exception appended after a
            ' comma, for example "message, source".
            If Tran IsNot Nothing Then Tran.Rollback()
            Throw New Exception(ex.Message & ", " & ex.Source, ex.InnerException)

        Finally
            Comm.Dispose()
            Conn.Close()
            Conn.Dispose()

        End Try


    End Sub
    ''' <summary>
    ''' The same delete pattern, applied to the SazetaDeklaracija table, which
    ''' UcitajNapomenuZaDokument maps to kind code 2.
    ''' </summary>
    Public Sub ObrisiSazetuDeklaraciju(ByVal BrojDokumenta As String)
        Dim Conn As New SqlClient.SqlConnection(GeneralFunctions.ConnString)
        Dim Comm As New SqlClient.SqlCommand
        Dim Tran As SqlTransaction
        Try
            Comm.CommandText = "DELETE SazetaDeklaracija WHERE BrojDokumenta=@BrojDokumenta"
            Comm.Parameters.Clear()
            Comm.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDokumenta
            Conn.Open()
            Comm.Connection = Conn
            Tran = Conn.BeginTransaction
            Comm.Transaction = Tran

            Comm.ExecuteNonQuery()
            Tran.Commit()
        Catch ex As Exception
            If Tran IsNot Nothing Then Tran.Rollback()
            Throw New Exception(ex.Message & ", " & ex.Source, ex.InnerException)

        Finally
            Comm.Dispose()
            Conn.Close()
            Conn.Dispose()

        End Try


    End Sub
    ''' <summary>
    ''' The same delete pattern for the CIM table, which corresponds to kind code 7 in
    ''' UcitajNapomenuZaDokument.
    ''' </summary>
    Public Sub ObrisiCIM(ByVal BrojDokumenta As String)
        Dim Conn As New SqlClient.SqlConnection(GeneralFunctions.ConnString)
        Dim Comm As New SqlClient.SqlCommand
        Dim Tran As SqlTransaction
        Try
            Comm.CommandText = "DELETE CIM WHERE BrojDokumenta=@BrojDokumenta"
            Comm.Parameters.Clear()
            Comm.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDokumenta
            Conn.Open()
            Comm.Connection = Conn
            Tran = Conn.BeginTransaction
            Comm.Transaction = Tran

            Comm.ExecuteNonQuery()
            Tran.Commit()
        Catch ex As Exception
            If Tran IsNot Nothing Then Tran.Rollback()
            Throw New Exception(ex.Message & ", " & ex.Source, ex.InnerException)

        Finally
            Comm.Dispose()
            Conn.Close()
            Conn.Dispose()

        End Try


    End Sub
    ''' <summary>
    ''' The same delete pattern for the CMR table, which corresponds to kind code 5.
    ''' </summary>
    Public Sub ObrisiCMR(ByVal BrojDokumenta As String)
        Dim Conn As New SqlClient.SqlConnection(GeneralFunctions.ConnString)
        Dim Comm As New SqlClient.SqlCommand
        Dim Tran As SqlTransaction
        Try
            Comm.CommandText = "DELETE CMR WHERE BrojDokumenta=@BrojDokumenta"
            Comm.Parameters.Clear()
            Comm.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDokumenta
            Conn.Open()
            Comm.Connection = Conn
            Tran = Conn.BeginTransaction
            Comm.Transaction = Tran

            Comm.ExecuteNonQuery()
            Tran.Commit()
        Catch ex As Exception
            If Tran IsNot Nothing Then Tran.Rollback()
            Throw New Exception(ex.Message & ", " & ex.Source, ex.InnerException)

        Finally
            Comm.Dispose()
            Conn.Close()
            Conn.Dispose()

        End Try


    End Sub
    ''' <summary>
    ''' The same delete pattern for the EUR table, which corresponds to kind code 6.
    ''' </summary>
    Public Sub ObrisiEUR(ByVal BrojDokumenta As String)
        Dim Conn As New SqlClient.SqlConnection(GeneralFunctions.ConnString)
        Dim Comm As New SqlClient.SqlCommand
        Dim Tran As SqlTransaction
        Try
            Comm.CommandText = "DELETE EUR WHERE BrojDokumenta=@BrojDokumenta"
            Comm.Parameters.Clear()
            Comm.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDokumenta
            Conn.Open()
            Comm.Connection = Conn
            Tran = Conn.BeginTransaction
            Comm.Transaction = Tran

            Comm.ExecuteNonQuery()
            Tran.Commit()
        Catch ex As Exception
            If Tran IsNot Nothing Then Tran.Rollback()
            Throw New Exception(ex.Message & ", " & ex.Source, ex.InnerException)

        Finally
            Comm.Dispose()
            Conn.Close()
            Conn.Dispose()

        End Try


    End Sub
    ''' <summary>
    ''' The same delete pattern for the AWB table, which corresponds to kind code 8.
    ''' </summary>
    Public Sub ObrisiAWB(ByVal BrojDokumenta As String)
        Dim Conn As New SqlClient.SqlConnection(GeneralFunctions.ConnString)
        Dim Comm As New SqlClient.SqlCommand
        Dim Tran As SqlTransaction
        Try

            Comm.CommandText = "DELETE AWB WHERE BrojDokumenta=@BrojDokumenta"
            Comm.Parameters.Clear()
            Comm.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDokumenta
            Conn.Open()
            Comm.Connection = Conn
            Tran = Conn.BeginTransaction
            Comm.Transaction = Tran

            Comm.ExecuteNonQuery()
            Tran.Commit()
        Catch ex As Exception
            If Tran IsNot Nothing Then Tran.Rollback()
            Throw New Exception(ex.Message & ", " & ex.Source, ex.InnerException)

        Finally
            Comm.Dispose()
            Conn.Close()
            Conn.Dispose()

        End Try


    End Sub
    ''' <summary>
    ''' The same delete pattern for the FBL table, which corresponds to kind code 9.
    ''' </summary>
    Public Sub ObrisiFBL(ByVal BrojDokumenta As String)
        Dim Conn As New SqlClient.SqlConnection(GeneralFunctions.ConnString)
        Dim Comm As New SqlClient.SqlCommand
        Dim Tran As SqlTransaction
        Try
            Comm.CommandText = "DELETE FBL WHERE BrojDokumenta=@BrojDokumenta"
            Comm.Parameters.Clear()
            Comm.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDokumenta
            Conn.Open()
            Comm.Connection = Conn
            Tran = Conn.BeginTransaction
            Comm.Transaction = Tran

            Comm.ExecuteNonQuery()
            Tran.Commit()
        Catch ex As Exception
            If Tran IsNot Nothing Then Tran.Rollback()
            Throw New Exception(ex.Message & ", " & ex.Source, ex.InnerException)

        Finally
            Comm.Dispose()
            Conn.Close()
            Conn.Dispose()

        End Try
    End Sub
    ''' <summary>
    ''' Removes a CT2 document in two statements, CT2BIS rows first and then CT2 rows. Both run in
    ''' one transaction, so a failure in either rolls back both and neither table is changed.
    ''' </summary>
    Public Sub ObrisiCT2(ByVal BrojDokumenta As String)
        Dim Conn As New SqlClient.SqlConnection(GeneralFunctions.ConnString)
        Dim Comm As New SqlClient.SqlCommand
        Dim Tran As SqlTransaction
        Try

            Conn.Open()
            Comm.Connection = Conn
            Tran = Conn.BeginTransaction
            Comm.Transaction = Tran

            ' Here the connection and transaction are set up before the command text is written,
            ' because one command object is reused for both deletes.
            Comm.CommandText = "DELETE CT2BIS WHERE BrojDokumenta=@BrojDokumenta"
            Comm.Parameters.Clear()
            Comm.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDokumenta
            Comm.ExecuteNonQuery()

            ' Clearing before re-adding is required because the same command is reused. Without
            ' it, the command would carry @BrojDokumenta twice.
            Comm.CommandText = "DELETE CT2 WHERE BrojDokumenta=@BrojDokumenta"
            Comm.Parameters.Clear()
            Comm.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDokumenta

            Comm.ExecuteNonQuery()
            Tran.Commit()
        Catch ex As Exception
            If Tran IsNot Nothing Then Tran.Rollback()
            Throw New Exception(ex.Message & ", " & ex.Source, ex.InnerException)

        Finally
            Comm.Dispose()
            Conn.Close()
            Conn.Dispose()

        End Try
    End Sub
    ''' <summary>
    ''' Reads the Napomena column of one document from the table that matches its kind code. It
    ''' returns the first value found for that BrojDokumenta.
    ''' </summary>
    Public Function UcitajNapomenuZaDokument(ByVal BrojDokumenta As String, ByVal VrstaDokumentaID As String) As String

        Dim Conn As New SqlConnection(GeneralFunctions.ConnString)
        Dim Comm As New SqlCommand
        Dim Napomena As String = ""
        Comm.Connection = Conn
        Try

            Dim Tabela As String = ""

            ' Maps kind codes to table names: 1 Deklaracija, 2 SazetaDeklaracija, 5 CMR, 6 EUR, 7
            ' CIM, 8 AWB, 9 FBL, 10 CT2. These are the same tables the Obrisi methods delete from.
            ' Only these eight codes are mapped.
            Select Case VrstaDokumentaID

                Case 1
                    Tabela = "Deklaracija"
                Case 2
                    Tabela = "SazetaDeklaracija"
                Case 5
                    Tabela = "CMR"
                Case 6
                    Tabela = "EUR"
                Case 7
                    Tabela = "CIM"
                Case 8
                    Tabela = "AWB"
                Case 9
                    Tabela = "FBL"
                Case 10
                    Tabela = "CT2"

            End Select
            ' A table name cannot be passed as an SQL parameter, so it is concatenated into the
            ' text, while BrojDokumenta stays a parameter.
            Comm.CommandText = "SELECT Napomena FROM " & Tabela & " WHERE BrojDokumenta = @BrojDokumenta"

            Comm.Parameters.Clear()

            Comm.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDokumenta

            Conn.Open()
            ' When no row matches, ExecuteScalar returns Nothing, and the method then returns
            ' Nothing.
            Napomena = Comm.ExecuteScalar()

            Return Napomena

        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            Conn.Close()

        End Try
    End Function
    ''' <summary>
    ''' Records a customs mark and its date for one document through usp_UpisiCarinskuOznaku, in its
    ''' own transaction. The kind code arrives as a string and is assigned to an Int parameter.
    ''' </summary>
    Public Sub UpisiCarinskuOznaku(ByVal BrojDokumenta As String, ByVal VrstaDokumentaID As String, ByVal CarinskaOznaka As String, ByVal Datum As Date)
        Dim Conn As New SqlConnection(GeneralFunctions.ConnString)
        Dim Comm As New SqlCommand
        Comm.CommandType = CommandType.StoredProcedure
        Comm.CommandText = "usp_UpisiCarinskuOznaku"
        Dim Tran As SqlTransaction
        Try
            Conn.Open()
            Comm.Connection = Conn
            Tran = Conn.BeginTransaction()

            Comm.Parameters.Clear()

            Comm.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDokumenta
            Comm.Parameters.Add("@VrstaDokumentaID", SqlDbType.Int).Value = VrstaDokumentaID
            Comm.Parameters.Add("@CarinskaOznaka", SqlDbType.NVarChar).Value = CarinskaOznaka
            Comm.Parameters.Add("@Datum", SqlDbType.DateTime).Value = Datum
            Comm.Transaction = Tran

            ' If the procedure fails, the rollback in the Catch block undoes its work before the
            ' message is rethrown, in the same way as the other Snimi methods.
            Comm.ExecuteNonQuery()
            Tran.Commit()

        Catch ex As Exception
            If Tran IsNot Nothing Then Tran.Rollback()
            Throw New Exception(ex.Message)
        Finally
            Conn.Close()

        End Try

    End Sub


End Class
