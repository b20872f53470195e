' Reads and writes print layouts for forms. A layout header lives in PodesavanjeStampa (form,
' name, printer, user, Standard flag), and its fields, with position, size, font and alignment,
' live in RubrikeStampa. Loads fill typed DataSets through SqlDataAdapter. Each write opens its
' own connection and runs stored procedures in one transaction, rolling back on any error. A new
' layout is created by inserting the header first, to obtain the PodesavanjeID the procedure
' returns, and then inserting the field rows under it. Later edits update the header and only the
' modified field rows. PodesiDefaultPodesavanjeID asks a procedure to mark a layout as standard
' for a form, and UcitajDefaultPodesavanjeID reads back the row with Standard=1.
Imports Logistic.General
Imports System.Data
Imports System.Data.SqlClient

Public Class clsPodesavanjeStampeData

    Public Function UcitajPodesavanjeZaStampu() As DSPodesavanjeStampa

        Dim PodesavanjeStampa As New DSPodesavanjeStampa
        Dim Konekcija As New SqlConnection(GeneralFunctions.ConnString)
        Dim Adapter As New SqlDataAdapter
        Dim Komanda As New SqlCommand

        Try

            Komanda.Connection = Konekcija
            ' Both tables are loaded without a filter through one command; only its text changes
            ' between the two Fill calls, and each Fill opens and closes the connection itself.
            Komanda.CommandText = "SELECT * FROM ObrazacStampa"
            Adapter.SelectCommand = Komanda
            Adapter.Fill(PodesavanjeStampa.ObrazacStampa)

            Komanda.CommandText = "SELECT * FROM PodesavanjeStampa"
            Adapter.SelectCommand = Komanda
            Adapter.Fill(PodesavanjeStampa.PodesavanjeStampa)

            Return PodesavanjeStampa

        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            Konekcija.Close()
            Konekcija.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Creates a layout for form ObrazacID and inserts every row of DSStampa under it. As a side
    ''' effect, each row's PodesavanjeID in the caller's DataSet is overwritten with the new key.
    ''' </summary>
    Public Sub DodajNovoPodesavanjeStampe(ObrazacID As Integer, Naziv As String, Stampac As String, Korisnik As String, DSStampa As DSRubrikeStampa)

        Dim PodesavanjeID As Integer

        Dim Konekcija As New SqlConnection(GeneralFunctions.ConnString)
        Dim Komanda As New SqlCommand

        Konekcija.Open()
        Dim Transakcija As SqlTransaction = Konekcija.BeginTransaction

        Try

            Komanda.Connection = Konekcija
            Komanda.Transaction = Transakcija
            Komanda.CommandType = CommandType.StoredProcedure
            Komanda.CommandText = "usp_InsertPodesavanjeStampa"

            Komanda.Parameters.Clear()
            Komanda.Parameters.Add("@ObrazacID", SqlDbType.Int).Value = ObrazacID
            Komanda.Parameters.Add("@Naziv", SqlDbType.NVarChar).Value = Naziv
            Komanda.Parameters.Add("@Stampac", SqlDbType.NVarChar).Value = Stampac
            Komanda.Parameters.Add("@Korisnik", SqlDbType.VarChar).Value = Korisnik
            ' The procedure returns the new layout's key through this output parameter, and its
            ' value is readable only after ExecuteNonQuery has run.
            Dim ParametarPodesavanjeID As New SqlParameter("@PodesavanjeID", SqlDbType.Int)
            ParametarPodesavanjeID.Direction = ParameterDirection.Output
            Komanda.Parameters.Add(ParametarPodesavanjeID)

            Komanda.ExecuteNonQuery()

            ' If the procedure leaves the output NULL, CInt throws on DBNull and the header insert
            ' is rolled back.
            PodesavanjeID = CInt(ParametarPodesavanjeID.Value)

            ' The header must be inserted before the field rows because each field insert needs
            ' the key read just above.
            Komanda.CommandText = "usp_InsertRubrikeStampa"

            ' Every row is inserted whatever its RowState. For example, a DataSet with 12 rows
            ' produces one header call and 12 field calls in one transaction, and all 12 rows end
            ' up holding the new PodesavanjeID.
            For Each Rubrika As DSRubrikeStampa.RubrikeStampaRow In DSStampa.RubrikeStampa

                Komanda.Parameters.Clear()

                ' The key is written into the row first and then read back into the parameter, so
                ' the caller's DataSet already carries the new key after the save.
                Rubrika.PodesavanjeID = PodesavanjeID

                Komanda.Parameters.Add("@PodesavanjeID", SqlDbType.Int).Value = Rubrika.PodesavanjeID
                Komanda.Parameters.Add("@Oznaka", SqlDbType.NVarChar).Value = Rubrika.Oznaka
                Komanda.Parameters.Add("@Polja", SqlDbType.NVarChar).Value = Rubrika.Polja
                Komanda.Parameters.Add("@PozicijaX", SqlDbType.Int).Value = Rubrika.PozicijaX
                Komanda.Parameters.Add("@PozicijaY", SqlDbType.Int).Value = Rubrika.PozicijaY
                Komanda.Parameters.Add("@Sirina", SqlDbType.Int).Value = Rubrika.Sirina
                Komanda.Parameters.Add("@Visina", SqlDbType.Int).Value = Rubrika.Visina
                Komanda.Parameters.Add("@NazivFonta", SqlDbType.NVarChar).Value = Rubrika.NazivFonta
                Komanda.Parameters.Add("@VelicinaFonta", SqlDbType.Int).Value = Rubrika.VelicinaFonta
                Komanda.Parameters.Add("@StilFonta", SqlDbType.NVarChar).Value = Rubrika.StilFonta
                Komanda.Parameters.Add("@Uravnanje", SqlDbType.NVarChar).Value = Rubrika.Uravnanje
                Komanda.Parameters.Add("@ZnakSpajanje", SqlDbType.NVarChar).Value = Rubrika.ZnakSpajanje
                Komanda.Parameters.Add("@indeks", SqlDbType.Int).Value = Rubrika.indeks
                Komanda.ExecuteNonQuery()

            Next

            Transakcija.Commit()

        Catch ex As Exception
            Transakcija.Rollback()
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            Konekcija.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Updates the printer and user of an existing layout, then saves only the field rows whose
    ''' RowState is Modified, all in one transaction.
    ''' </summary>
    Public Sub SnimiPodesavanjaStampe(DSStampa As DSRubrikeStampa, PodesavanjeID As Integer,
                                      Stampac As String, Korisnik As String)

        Dim Konekcija As New SqlConnection(GeneralFunctions.ConnString)
        Dim Komanda As New SqlCommand

        Konekcija.Open()
        Dim Transakcija As SqlTransaction = Konekcija.BeginTransaction

        Try

            Komanda.Connection = Konekcija
            Komanda.Transaction = Transakcija
            Komanda.CommandType = CommandType.StoredProcedure

            Komanda.CommandText = "usp_UpdatePodesavanjeStampa"
            Komanda.Parameters.Clear()
            Komanda.Parameters.Add("@PodesavanjeID", SqlDbType.Int).Value = PodesavanjeID
            Komanda.Parameters.Add("@Stampac", SqlDbType.NVarChar).Value = Stampac
            Komanda.Parameters.Add("@Korisnik", SqlDbType.VarChar).Value = Korisnik
            Komanda.ExecuteNonQuery()

            Komanda.CommandText = "usp_SnimiPodesavanjeStampe"

            For Each Red As DSRubrikeStampa.RubrikeStampaRow In DSStampa.RubrikeStampa

                ' Added and Deleted rows are skipped, so fields added in memory are not saved
                ' here. AcceptChanges is not called, so saved rows stay Modified afterwards.
                If Red.RowState = DataRowState.Modified Then

                    Komanda.Parameters.Clear()

                    ' Each row's own PodesavanjeID is sent, not the PodesavanjeID argument; the
                    ' argument is used only for the header update above.
                    Komanda.Parameters.Add("@PodesavanjeID", SqlDbType.Int).Value = Red.PodesavanjeID
                    Komanda.Parameters.Add("@Oznaka", SqlDbType.NVarChar).Value = Red.Oznaka
                    Komanda.Parameters.Add("@Polja", SqlDbType.NVarChar).Value = Red.Polja
                    Komanda.Parameters.Add("@PozicijaX", SqlDbType.Int).Value = Red.PozicijaX
                    Komanda.Parameters.Add("@PozicijaY", SqlDbType.Int).Value = Red.PozicijaY
                    Komanda.Parameters.Add("@Sirina", SqlDbType.Int).Value = Red.Sirina
                    Komanda.Parameters.Add("@Visina", SqlDbType.Int).Value = Red.Visina
                    Komanda.Parameters.Add("@NazivFonta", SqlDbType.NVarChar).Value = Red.NazivFonta
                    Komanda.Parameters.Add("@VelicinaFonta", SqlDbType.Int).Value = Red.VelicinaFonta
                    Komanda.Parameters.Add("@StilFonta", SqlDbType.NVarChar).Value = Red.StilFonta
                    Komanda.Parameters.Add("@Uravnanje", SqlDbType.NVarChar).Value = Red.Uravnanje
                    Komanda.Parameters.Add("@ZnakSpajanje", SqlDbType.NVarChar).Value = Red.ZnakSpajanje
                    Komanda.Parameters.Add("@indeks", SqlDbType.Int).Value = Red.indeks
                    Komanda.ExecuteNonQuery()
                End If
            Next
            ' The commit covers the header update and all modified rows together, so a failure on
            ' any row also undoes the header change.
            Transakcija.Commit()

        Catch ex As Exception
            Transakcija.Rollback()
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            Konekcija.Close()
        End Try

    End Sub

    Public Sub PodesiDefaultPodesavanjeID(ObrazacID As Integer, PodesavanjeID As Integer)

        Dim Konekcija As New SqlConnection(GeneralFunctions.ConnString)
        Dim Komanda As New SqlCommand

        Konekcija.Open()
        Dim Transakcija As SqlTransaction = Konekcija.BeginTransaction

        Try

            Komanda.Connection = Konekcija
            Komanda.Transaction = Transakcija
            Komanda.CommandType = CommandType.StoredProcedure

            ' A single procedure call is still wrapped in a transaction, so any failure reported
            ' by the procedure is rolled back as a whole.
            Komanda.CommandText = "usp_StandardnoPodesavanjeStampa"
            Komanda.Parameters.Clear()
            Komanda.Parameters.Add("@PodesavanjeID", SqlDbType.Int).Value = PodesavanjeID
            Komanda.Parameters.Add("@ObrazacID", SqlDbType.Int).Value = ObrazacID
            Komanda.ExecuteNonQuery()

            Transakcija.Commit()

        Catch ex As Exception
            Transakcija.Rollback()
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            Konekcija.Close()
        End Try

    End Sub

    Public Sub ObrisiPodesavanje(PodesavanjeID As Integer)

        Dim Konekcija As New SqlConnection(GeneralFunctions.ConnString)
        Dim Komanda As New SqlCommand

        Konekcija.Open()
        Dim Transakcija As SqlTransaction = Konekcija.BeginTransaction

        Try
            Komanda.Connection = Konekcija
            Komanda.Transaction = Transakcija
            Komanda.CommandType = CommandType.StoredProcedure

            ' Only the layout key is passed; whatever the procedure removes happens inside this
            ' one transaction.
            Komanda.CommandText = "usp_ObrisiPodesavanjeStampa"
            Komanda.Parameters.Clear()
            Komanda.Parameters.Add("@PodesavanjeID", SqlDbType.Int).Value = PodesavanjeID
            Komanda.ExecuteNonQuery()

            Transakcija.Commit()

        Catch ex As Exception
            Transakcija.Rollback()
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            Konekcija.Close()
        End Try

    End Sub

    Public Function UcitajDefaultPodesavanjeID(ObrazacID As Integer) As Integer

        Dim PodesavanjeID As Integer

        Dim Konekcija As New SqlConnection(GeneralFunctions.ConnString)
        Dim Komanda As New SqlCommand

        Komanda.Connection = Konekcija

        Try

            ' Standard=1 selects the layout marked as standard for the form.
            Komanda.CommandText = "SELECT PodesavanjeID FROM PodesavanjeStampa WHERE ObrazacID = @ObrazacID AND Standard=1"
            Komanda.Parameters.Clear()
            Komanda.Parameters.Add("@ObrazacID", SqlDbType.Int).Value = ObrazacID
            ' The connection is opened explicitly here, because ExecuteScalar, unlike Fill,
            ' requires an open connection.
            Konekcija.Open()

            ' ExecuteScalar returns Nothing when no row matches, and CInt(Nothing) is 0, so a form
            ' with no standard layout yields 0. With several matches, the first row's value is
            ' returned. A NULL PodesavanjeID makes CInt throw.
            PodesavanjeID = CInt(Komanda.ExecuteScalar())

            Return PodesavanjeID

        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            Konekcija.Close()
        End Try

    End Function

    Public Function UcitajPodesavanjaStampe(ObrazacID As Integer) As DSPodesavanjeStampa

        Dim PodesavanjeStampa As New DSPodesavanjeStampa
        Dim Konekcija As New SqlConnection(GeneralFunctions.ConnString)
        Dim Adapter As New SqlDataAdapter
        Dim Komanda As New SqlCommand

        Try

            Komanda.Connection = Konekcija

            Komanda.CommandText = "SELECT * FROM PodesavanjeStampa WHERE ObrazacID=@ObrazacID"
            Komanda.Parameters.Clear()
            Komanda.Parameters.Add("@ObrazacID", SqlDbType.Int).Value = ObrazacID

            Adapter.SelectCommand = Komanda
            ' Only the PodesavanjeStampa table is filled, and only for one form; the ObrazacStampa
            ' table of the returned DataSet stays empty.
            Adapter.Fill(PodesavanjeStampa.PodesavanjeStampa)

            Return PodesavanjeStampa

        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            Konekcija.Close()
        End Try

    End Function

    Public Function UcitajRubrikeStampa(PodesavanjeID As Integer) As DSRubrikeStampa

        Dim Stampa As New DSRubrikeStampa
        Dim Konekcija As New SqlConnection(GeneralFunctions.ConnString)
        Dim Adapter As New SqlDataAdapter
        Dim Komanda As New SqlCommand

        Try

            Komanda.Connection = Konekcija
            ' Ordering by indeks returns the fields in the sequence stored through the @indeks
            ' parameter on insert and update.
            Komanda.CommandText = "SELECT * FROM RubrikeStampa WHERE PodesavanjeID=@PodesavanjeID order by indeks"
            ' The command is new, so unlike the other loaders it has no earlier parameters to
            ' clear.
            Komanda.Parameters.Add("@PodesavanjeID", SqlDbType.Int).Value = PodesavanjeID
            Adapter.SelectCommand = Komanda
            Adapter.Fill(Stampa.RubrikeStampa)

            Return Stampa

        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            Konekcija.Close()
        End Try

    End Function

End Class
