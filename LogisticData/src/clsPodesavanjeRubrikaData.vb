' Loads and saves two sets of per-procedure settings against SQL Server: field settings from
' vPodesavanjeRubrika and duty settings from vPostupakDazbine, each filtered by PostupakID into a
' typed DataSet. The caller edits the returned DataSet and passes it back to the matching save
' method. Loads let SqlDataAdapter.Fill open and close the connection. Saves open the connection
' themselves, call a stored procedure once per row inside a single transaction, and roll
' everything back on the first failure. Every method rethrows errors as a plain Exception.
Imports Logistic.General
Imports Logistic.Documents
Imports System.Data
Imports System.Data.SqlClient

Public Class clsPodesavanjeRubrikaData

    Public Function UcitajPodesavanjeRubrika(PostupakID As Integer) As DSPodesavanjeRubrika

        Dim Konekcija As New SqlConnection(GeneralFunctions.ConnString)
        Dim Komanda As New SqlCommand
        Dim Adapter As New SqlDataAdapter
        Dim Podesavanja As New DSPodesavanjeRubrika

        Try

            Komanda.Connection = Konekcija
            ' Only one PostupakID is selected, so in practice indeks alone sets the row order.
            Komanda.CommandText = "SELECT * FROM vPodesavanjeRubrika WHERE PostupakID=@PostupakID ORDER BY PostupakID,indeks"
            Komanda.Parameters.Clear()
            Komanda.Parameters.Add("@PostupakID", SqlDbType.Int).Value = PostupakID
            Adapter.SelectCommand = Komanda
            ' Fill opens the closed connection itself and closes it again, so no explicit Open is
            ' needed before it.
            Adapter.Fill(Podesavanja.PodesavanjeRubrika)

            Return Podesavanja

        Catch ex As Exception
            ' The new Exception keeps the original message and the original's inner exception, but
            ' not the original exception itself, so callers cannot catch a SqlException by type
            ' here.
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            Konekcija.Close()
            Konekcija.Dispose()
        End Try

    End Function

    Public Sub SnimiPodesavanjeRubrika(PodesavanjeRubrika As DSPodesavanjeRubrika)

        Dim Konekcija As New SqlConnection(GeneralFunctions.ConnString)
        Dim Komanda As New SqlCommand
        ' The connection is opened and the transaction begun before the Try, so a failure at this
        ' point propagates as it is, outside the rollback and cleanup below.
        Konekcija.Open()
        Dim Transakcija As SqlTransaction = Konekcija.BeginTransaction()

        Try

            Komanda.Connection = Konekcija
            Komanda.Transaction = Transakcija
            Komanda.CommandType = CommandType.StoredProcedure


            Komanda.CommandText = "usp_SnimiPodesavanjeRubrika"

            For Each Red As DSPodesavanjeRubrika.PodesavanjeRubrikaRow In PodesavanjeRubrika.PodesavanjeRubrika

                ' Only rows the caller edited reach the database; Added and Deleted rows are
                ' skipped. AcceptChanges is not called, so saved rows stay Modified and would be
                ' sent again if the same DataSet were saved a second time.
                If Red.RowState = DataRowState.Modified Then

                    ' The same command is reused for every row, so the previous row's parameters
                    ' must be cleared before the ten new values are added.
                    Komanda.Parameters.Clear()
                    Komanda.Parameters.Add("@PostupakID", SqlDbType.Int).Value = Red.PostupakID
                    Komanda.Parameters.Add("@Oznaka", SqlDbType.NVarChar).Value = Red.Oznaka
                    Komanda.Parameters.Add("@DuzinaTeksta", SqlDbType.Int).Value = Red.DuzinaTeksta
                    Komanda.Parameters.Add("@Blokirana", SqlDbType.TinyInt).Value = Red.Blokirana
                    Komanda.Parameters.Add("@Kalkulator", SqlDbType.TinyInt).Value = Red.Kalkulator
                    Komanda.Parameters.Add("@Tekst", SqlDbType.NVarChar).Value = Red.Tekst
                    Komanda.Parameters.Add("@SifarnikTip", SqlDbType.Int).Value = Red.SifarnikTip
                    Komanda.Parameters.Add("@Sifra", SqlDbType.NVarChar).Value = Red.Sifra
                    Komanda.Parameters.Add("@Naziv", SqlDbType.NVarChar).Value = Red.Naziv
                    Komanda.Parameters.Add("@Pravilnik", SqlDbType.NVarChar).Value = Red.Pravilnik

                    Komanda.ExecuteNonQuery()
                End If
            Next

            ' The commit is reached only after every modified row has been saved; an exception on
            ' any row rolls back the rows already written.
            Transakcija.Commit()

        Catch ex As Exception
            Transakcija.Rollback()
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            Konekcija.Close()
            Konekcija.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Returns the duty settings of one procedure, loaded the same way as UcitajPodesavanjeRubrika.
    ''' </summary>
    Public Function UcitajDazbineZaPostupak(PostupakID As Integer) As DSPostupakDazbine

        Dim Konekcija As New SqlConnection(GeneralFunctions.ConnString)
        Dim Komanda As New SqlCommand
        Dim Adapter As New SqlDataAdapter
        Dim PostupakDazbine As New DSPostupakDazbine

        Try

            Komanda.Connection = Konekcija
            ' There is no ORDER BY, so rows arrive in whatever order the server returns them.
            Komanda.CommandText = "SELECT * FROM vPostupakDazbine WHERE PostupakID=@PostupakID"

            Komanda.Parameters.Clear()
            Komanda.Parameters.Add("@PostupakID", SqlDbType.Int).Value = PostupakID

            Adapter.SelectCommand = Komanda
            Adapter.Fill(PostupakDazbine.PostupakDazbine)

            Return PostupakDazbine

        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            Konekcija.Close()
            Konekcija.Dispose()
        End Try

    End Function

    Public Sub SnimiPostupakDazbine(PostupakDazbine As DSPostupakDazbine)

        Dim Konekcija As New SqlConnection(GeneralFunctions.ConnString)
        Dim Komanda As New SqlCommand

        Konekcija.Open()
        Dim Transakcija As SqlTransaction = Konekcija.BeginTransaction

        Komanda.CommandType = CommandType.StoredProcedure
        Komanda.Connection = Konekcija
        Komanda.Transaction = Transakcija

        Try

            Komanda.CommandText = "usp_SnimiPostupakDazbina"

            ' Unlike SnimiPodesavanjeRubrika, this loop sends every row regardless of RowState, so
            ' the procedure runs once per duty row even for unchanged rows.
            For Each Dazbina As DSPostupakDazbine.PostupakDazbineRow In PostupakDazbine.PostupakDazbine
                Komanda.Parameters.Clear()
                Komanda.Parameters.Add("@PostupakID", SqlDbType.Int).Value = Dazbina.PostupakID
                Komanda.Parameters.Add("@SifraDazbine", SqlDbType.VarChar).Value = Dazbina.SifraDazbine
                Komanda.Parameters.Add("@ObracunavaSe", SqlDbType.Bit).Value = Dazbina.ObracunavaSe
                Komanda.Parameters.Add("@Vrsta", SqlDbType.Bit).Value = Dazbina.Vrsta
                Komanda.Parameters.Add("@Osnovica", SqlDbType.Bit).Value = Dazbina.Osnovica
                Komanda.Parameters.Add("@Stopa", SqlDbType.Bit).Value = Dazbina.Stopa
                Komanda.Parameters.Add("@Iznos", SqlDbType.Bit).Value = Dazbina.Iznos
                Komanda.Parameters.Add("@SamoPrvoNaim", SqlDbType.Bit).Value = Dazbina.SamoPrvoNaim
                Komanda.Parameters.Add("@IznosDazbina", SqlDbType.Money).Value = Dazbina.IznosDazbina
                Komanda.ExecuteNonQuery()
            Next

            Transakcija.Commit()

        Catch ex As Exception
            Transakcija.Rollback()
            ' Only the message is carried here; the inner exception is dropped, unlike in the
            ' other methods.
            Throw New Exception(ex.Message)
        Finally
            Konekcija.Close()
            Konekcija.Dispose()
        End Try

    End Sub

End Class
