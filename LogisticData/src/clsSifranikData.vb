' Reads SQL Server tables, views and one table-valued function into newly created typed DataSets
' (and one untyped DataTable), and runs a few scalar queries that return a single date or ID.
' Every method is independent: it builds its own SqlConnection from ConnString, reuses one
' SqlCommand (and, where present, one SqlDataAdapter) for all of its queries, and closes and
' disposes the connection in Finally. The class has no fields, so nothing is shared between calls
' and no call order is required. Any failure reaches the caller as a new plain Exception built
' from the original's message and inner exception.
Imports Logistic.General
Imports Logistic.General.GeneralFunctions

Public Class clsSifranikData

    ''' <summary>
    ''' Fills three tables in a chain: PosaoPodvrsta rows carry a PosaoVrstaID and PosaoPostupak
    ''' rows carry a PodvrstaID, as the query in VratiPosaoZaPostupak shows. The parent table is
    ''' loaded first and each child after it. On empty tables the caller gets a DataSet with empty
    ''' tables, not Nothing.
    ''' </summary>
    Public Function VratiVrstePosla() As DSPosao
        ' The connection is never opened explicitly here, because SqlDataAdapter.Fill opens a
        ' closed connection itself and closes it again after each Fill. This method therefore
        ' opens and closes it once per query.
        Dim cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConnString)
        Dim cm As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim ds As New DSPosao
        Try

            cm.Connection = cn

            cm.CommandText = "SELECT * FROM PosaoVrsta"
            da.SelectCommand = cm
            da.Fill(ds.PosaoVrsta)

            ' The adapter keeps a reference to the same command object, so changing CommandText is
            ' enough to run a new query. Rows from the previous Fill stay in their own table.
            cm.CommandText = "SELECT * FROM PosaoPodvrsta"
            da.SelectCommand = cm
            da.Fill(ds.PosaoPodvrsta)
            ' The expression is set after Fill, so NazivID is computed from each loaded row's
            ' Sifra and Naziv rather than taken from the database. For example, Sifra "12" and
            ' Naziv "Uvoz" give "(12) Uvoz".
            ds.PosaoPodvrsta.Columns("NazivID").Expression = "'('+Sifra+')'+' '+Naziv"

            cm.CommandText = "SELECT * FROM PosaoPostupak"
            da.SelectCommand = cm
            da.Fill(ds.PosaoPostupak)
            ' NazivID here joins PostupakID and Naziv with one space and no parentheses, unlike
            ' the PosaoPodvrsta format above. For example, PostupakID 40 and Naziv "Izvoz" give
            ' "40 Izvoz".
            ds.PosaoPostupak.Columns("NazivID").Expression = "PostupakID+' '+Naziv"

            Return ds
        Catch ex As Exception
            ' The rethrown object is a plain Exception whose InnerException is the original's
            ' inner exception, not the original itself. Callers therefore see only the message
            ' text, not a SqlException type.
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            ' Finally also runs after the Return above, and closing an already closed connection
            ' does nothing. This is why the same pair of calls is safe whether or not Fill left
            ' the connection open.
            cn.Close()
            cn.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Returns an untyped DataTable, so its columns are whatever vPostupak returns. Fill creates
    ''' the columns on the first load, and callers must address them by name without compile-time
    ''' checking.
    ''' </summary>
    Public Function PopuniPostupke() As DataTable
        Dim cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConnString)
        Dim cm As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim dt As New DataTable

        Try
            cm.Connection = cn

            cm.CommandText = "SELECT * FROM vPostupak"
            da.SelectCommand = cm
            da.Fill(dt)

            Return dt
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            cn.Close()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Builds the tariff DataSet from three sources and then renumbers the tariff rows in memory.
    ''' The longer timeout covers the larger queries.
    ''' </summary>
    Public Function PopuniCarinskuTarifu() As DSTarifa

        Dim cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConnString)
        Dim cm As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim ds As New DSTarifa
        Dim rw As DSTarifa.vCarinskaTarifaRow
        ' Starts at the Integer default of 0, so the first tariff row gets CTID 0.
        Dim RedniBroj As Integer

            Try
            ' 120 seconds, against the SqlCommand default of 30, for the queries below.
            cm.CommandTimeout = 120
            cm.Connection = cn

            cm.CommandText = "SELECT * FROM Odeljak"
            da.SelectCommand = cm
            da.Fill(ds.Odeljak)

            cm.CommandText = "SELECT * FROM Glava"
            da.SelectCommand = cm
            da.Fill(ds.Glava)

            ' The sort by TB and then RedniBroj fixes the order the loop below walks, so CTID
            ' follows tariff order rather than any key stored in the view.
            cm.CommandText = "SELECT * FROM vCarinskaTarifa Order By TB,RedniBroj"
            da.SelectCommand = cm
            da.Fill(ds.vCarinskaTarifa)

            ' Overwrites each row's CTID with a running number in fill order. Three rows get 0, 1
            ' and 2. Because the rows were loaded Unchanged, each assignment marks them Modified
            ' in the DataSet.
            For Each rw In ds.vCarinskaTarifa
                rw.CTID = RedniBroj
                RedniBroj += 1
            Next

            Return ds
            Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
            Finally
                cn.Close()
                cn.Dispose()
            End Try
    End Function

    ''' <summary>
    ''' Loads the code-list types and then all code-list entries into one DSSifarnik.
    ''' </summary>
    Public Function PopuniSifarnike() As DSSifarnik
        Dim cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConnString)
        Dim cm As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim ds As New DSSifarnik

        Try
            cm.Connection = cn

            cm.CommandText = "SELECT * FROM SifarnikTip"
            da.SelectCommand = cm
            da.Fill(ds.SifarnikTip)

            cm.Connection = cn
            ' The sort groups entries by SifarnikTip, then by RBPodpodela, then by Sifra. Bound
            ' controls show them in that order without sorting again.
            cm.CommandText = "SELECT * FROM Sifarnik ORDER BY SifarnikTip,RBPodpodela,Sifra"
            da.SelectCommand = cm
            da.Fill(ds.Sifarnik)

            Return ds
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            cn.Close()
            cn.Dispose()
        End Try


    End Function
    ''' <summary>
    ''' Loads the whole Komintent table sorted by Naziv, with the 120-second timeout, because every
    ''' row is read in one query.
    ''' </summary>
    Public Function PopuniAdresar() As DSAdresar
        Dim cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConnString)
        Dim cm As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim ds As New DSAdresar

        Try
            cm.CommandTimeout = 120
            cm.Connection = cn

            cm.CommandText = "SELECT * FROM Komintent ORDER BY Naziv"
            da.SelectCommand = cm
            da.Fill(ds.Komintent)

            Return ds
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            cn.Close()
            cn.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Reads the single KoletarnaTaksa table unfiltered and uses the default command timeout.
    ''' </summary>
    Public Function PopuniKoletarnuTaksu() As DSKoletarnaTaksa
        Dim cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConnString)
        Dim cm As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim ds As New DSKoletarnaTaksa

        Try
            cm.Connection = cn

            cm.CommandText = "SELECT * FROM KoletarnaTaksa"
            da.SelectCommand = cm
            da.Fill(ds.KoletarnaTaksa)

            Return ds
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            cn.Close()
            cn.Dispose()
        End Try


    End Function
    ''' <summary>
    ''' Same single-table pattern for TroskoviR44. An empty table yields a DataSet whose TroskoviR44
    ''' table has no rows.
    ''' </summary>
    Public Function PopuniTroskoveR44() As DSTroskoviR44
        Dim cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConnString)
        Dim cm As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim ds As New DSTroskoviR44

        Try
            cm.Connection = cn

            cm.CommandText = "SELECT * FROM TroskoviR44"
            da.SelectCommand = cm
            da.Fill(ds.TroskoviR44)


            Return ds
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            cn.Close()
            cn.Dispose()
        End Try


    End Function
    ''' <summary>
    ''' Returns every Povlastice row. PopuniPovlasticeEU returns the same DataSet type holding only
    ''' a subset.
    ''' </summary>
    Public Function PopuniPovlastice() As DSPovlastice
        Dim cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConnString)
        Dim cm As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim ds As New DSPovlastice

        Try
            cm.Connection = cn

            cm.CommandText = "SELECT * FROM Povlastice"
            da.SelectCommand = cm
            da.Fill(ds.Povlastice)


            Return ds
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            cn.Close()
            cn.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Fills the same DSPovlastice shape as PopuniPovlastice, so callers can bind either result the
    ''' same way.
    ''' </summary>
    Public Function PopuniPovlasticeEU() As DSPovlastice
        Dim cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConnString)
        Dim cm As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim ds As New DSPovlastice

        Try
            cm.Connection = cn

            ' Keeps only rows whose Sifra begins with the two characters EU. For example, "EU12"
            ' is kept and "XEU1" is not.
            cm.CommandText = "SELECT * FROM Povlastice WHERE LEFT(Sifra,2)='EU'"
            da.SelectCommand = cm
            da.Fill(ds.Povlastice)


            Return ds
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            cn.Close()
            cn.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Orders by TarifniBroj so rows come back in tariff-number order. The view-based
    ''' UcitajSezonskeStope below instead sorts by TB and RedniBroj.
    ''' </summary>
    Public Function PopuniSezonskeStope() As DSSezonskeStope
        Dim cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConnString)
        Dim cm As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim ds As New DSSezonskeStope

        Try
            cm.Connection = cn

            cm.CommandText = "SELECT * FROM SezonskeStope ORDER BY TarifniBroj"
            da.SelectCommand = cm
            da.Fill(ds.SezonskeStope)


            Return ds
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            cn.Close()
            cn.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Loads the Porez table as is, unsorted, so row order is whatever SQL Server returns.
    ''' </summary>
    Public Function PopuniPoreze() As DSPorezi
        Dim cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConnString)
        Dim cm As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim ds As New DSPorezi

        Try
            cm.Connection = cn

            cm.CommandText = "SELECT * FROM Porez"
            da.SelectCommand = cm
            da.Fill(ds.Porez)


            Return ds
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            cn.Close()
            cn.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Loads the raw Akciza table. UcitajAkcize reads the vAkcize view together with the matching
    ''' tariff numbers.
    ''' </summary>
    Public Function PopuniAkcize() As DSAkcize
        Dim cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConnString)
        Dim cm As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim ds As New DSAkcize

        Try
            cm.Connection = cn

            cm.CommandText = "SELECT * FROM Akciza"
            da.SelectCommand = cm
            da.Fill(ds.Akciza)


            Return ds
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            cn.Close()
            cn.Dispose()
        End Try


    End Function
    ''' <summary>
    ''' Uses the 120-second timeout for PPDazbine. UcitajPPDazbine reads the vPPDazbine view
    ''' instead.
    ''' </summary>
    Public Function PopuniPPDazbine() As DSPPDazbine
        Dim cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConnString)
        Dim cm As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim ds As New DSPPDazbine
        Try
            cm.CommandTimeout = 120
            cm.Connection = cn

            cm.CommandText = "SELECT * FROM PPDazbine"
            da.SelectCommand = cm
            da.Fill(ds.PPDazbine)


            Return ds
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            cn.Close()
            cn.Dispose()
        End Try


    End Function
    ''' <summary>
    ''' Loads every Kvota row with the longer timeout and no filter or sort.
    ''' </summary>
    Public Function PopuniKvote() As DSKvote
        Dim cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConnString)
        Dim cm As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim ds As New DSKvote
        Try
            cm.CommandTimeout = 120
            cm.Connection = cn

            cm.CommandText = "SELECT * FROM Kvota"
            da.SelectCommand = cm
            da.Fill(ds.Kvota)


            Return ds
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            cn.Close()
            cn.Dispose()
        End Try


    End Function
    ''' <summary>
    ''' Single-table load of PovlasticaStopa with the default timeout.
    ''' </summary>
    Public Function PopuniPovlasticeStope() As DSPovlasticaStopa
        Dim cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConnString)
        Dim cm As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim ds As New DSPovlasticaStopa

        Try
            cm.Connection = cn

            cm.CommandText = "SELECT * FROM PovlasticaStopa"
            da.SelectCommand = cm
            da.Fill(ds.PovlasticaStopa)


            Return ds
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            cn.Close()
            cn.Dispose()
        End Try


    End Function
    ''' <summary>
    ''' Fills two tables into one DataSet. CTPosebneOznake is read before TipPosebneOznake through
    ''' the same command.
    ''' </summary>
    Public Function PopuniCTPosebneOznake() As DSCTPosebneOznake

        Dim cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConnString)
        Dim cm As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim ds As New DSCTPosebneOznake

        Try
            cm.Connection = cn

            cm.CommandText = "SELECT * FROM CTPosebneOznake"
            da.SelectCommand = cm
            da.Fill(ds.CTPosebneOznake)

            cm.CommandText = "SELECT * FROM TipPosebneOznake"
            da.SelectCommand = cm
            da.Fill(ds.TipPosebneOznake)

            Return ds
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            cn.Close()
            cn.Dispose()
        End Try


    End Function
    ''' <summary>
    ''' Loads NaknadaRezerve with the 120-second timeout. Like the two methods after it, this reads
    ''' one table.
    ''' </summary>
    Public Function PopuniNaknadaRezerve() As DSNaknadaRezerve
        Dim cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConnString)
        Dim cm As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim ds As New DSNaknadaRezerve

        Try
            cm.CommandTimeout = 120
            cm.Connection = cn

            cm.CommandText = "SELECT * FROM NaknadaRezerve"
            da.SelectCommand = cm
            da.Fill(ds.NaknadaRezerve)

            Return ds
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            cn.Close()
            cn.Dispose()
        End Try


    End Function
    ''' <summary>
    ''' Same pattern for NaknadaEE: one table, longer timeout, no filter.
    ''' </summary>
    Public Function PopuniNaknadaEE() As DSNaknadaEE
        Dim cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConnString)
        Dim cm As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim ds As New DSNaknadaEE

        Try
            cm.CommandTimeout = 120
            cm.Connection = cn

            cm.CommandText = "SELECT * FROM NaknadaEE"
            da.SelectCommand = cm
            da.Fill(ds.NaknadaEE)

            Return ds
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            cn.Close()
            cn.Dispose()
        End Try


    End Function
    ''' <summary>
    ''' Same pattern for NaknadaEkoTaksa.
    ''' </summary>
    Public Function PopuniNaknadaEkoTaksa() As DSNaknadaEkoTaksa
        Dim cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConnString)
        Dim cm As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim ds As New DSNaknadaEkoTaksa

        Try
            cm.CommandTimeout = 120
            cm.Connection = cn

            cm.CommandText = "SELECT * FROM NaknadaEkoTaksa"
            da.SelectCommand = cm
            da.Fill(ds.NaknadaEkoTaksa)

            Return ds
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            cn.Close()
            cn.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Reads the vKodeksSifara view with the same three-key sort as the Sifarnik query in
    ''' PopuniSifarnike, so both lists come out grouped alike.
    ''' </summary>
    Public Function UcitajKodeksSifara() As DSKodeksSifara
        Dim cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConnString)
        Dim cm As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim ds As New DSKodeksSifara

        Try
            cm.CommandTimeout = 120
            cm.Connection = cn

            cm.CommandText = "SELECT * FROM vKodeksSifara ORDER BY SifarnikTip,RBPodpodela,Sifra"
            da.SelectCommand = cm
            da.Fill(ds.vKodeksSifara)


            Return ds
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            cn.Close()
            cn.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Returns the latest Datum found in Sifarnik.
    ''' </summary>
    Public Function VratiDatumSifarnika() As DateTime
        Dim cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConnString)
        Dim cm As SqlClient.SqlCommand = New SqlClient.SqlCommand

        Try
            cm.Connection = cn
            ' Unlike Fill, ExecuteScalar does not open the connection itself, so it must be opened
            ' before the query.
            cn.Open()

            cm.CommandText = "SELECT max(Datum) FROM Sifarnik"
            ' ExecuteScalar returns the first column of the first row. MAX over an empty table
            ' yields NULL, which arrives as DBNull. CDate cannot convert DBNull, so an empty table
            ' surfaces as the wrapped exception rather than a default date.
            Dim dtmDatum As DateTime = CDate(cm.ExecuteScalar())


            Return dtmDatum
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            cn.Close()
            cn.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Same MAX(Datum) lookup as VratiDatumSifarnika, run against CarinskaTarifa. An empty table
    ''' fails the same way.
    ''' </summary>
    Public Function VratiDatumCarinskeTarife() As DateTime
        Dim cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConnString)
        Dim cm As SqlClient.SqlCommand = New SqlClient.SqlCommand

        Try
            cm.Connection = cn
            cn.Open()

            cm.CommandText = "SELECT max(Datum) FROM CarinskaTarifa"
            Dim dtmDatum As DateTime = CDate(cm.ExecuteScalar())


            Return dtmDatum
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            cn.Close()
            cn.Dispose()
        End Try


    End Function
    ''' <summary>
    ''' Maps a PostupakID to its PosaoVrstaID through the PosaoPostupak and PosaoPodvrsta chain in a
    ''' single query.
    ''' </summary>
    Public Function VratiPosaoZaPostupak(ByVal PostupakID As Integer) As Integer
        Dim cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConnString)
        Dim cm As SqlClient.SqlCommand = New SqlClient.SqlCommand

        Try
            cm.Connection = cn
            cn.Open()

            ' The inner query finds the procedure's PodvrstaID, and the outer query returns that
            ' subtype's PosaoVrstaID. If the inner query matches more than one row, SQL Server
            ' raises an error, and that error is wrapped below.
            cm.CommandText = "SELECT PosaoVrstaID FROM PosaoPodvrsta WHERE PodvrstaID = (SELECT PodvrstaID FROM PosaoPostupak WHERE PostupakID = @PostupakID)"
            ' PostupakID is sent as a typed Int parameter rather than spliced into the SQL text.
            cm.Parameters.Add("@PostupakID", SqlDbType.Int).Value = PostupakID
            ' When no row matches, ExecuteScalar returns Nothing, and CInt(Nothing) is 0. An
            ' unknown PostupakID therefore returns 0 instead of throwing.
            Dim VrstaID As Integer = CInt(cm.ExecuteScalar())


            Return VrstaID
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            cn.Close()
            cn.Dispose()
        End Try


    End Function
    ''' <summary>
    ''' Reads the vPPDazbine view sorted by TB and then RedniBroj, the same order used for the
    ''' tariff rows in PopuniCarinskuTarifu.
    ''' </summary>
    Public Function UcitajPPDazbine() As DSPPDazbinePregled
        Dim cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConnString)
        Dim cm As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim ds As New DSPPDazbinePregled

        Try
            cm.Connection = cn

            cm.CommandText = "SELECT * FROM vPPDazbine ORDER BY TB,RedniBroj"
            da.SelectCommand = cm
            da.Fill(ds.vPPDazbine)

            Return ds
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            cn.Close()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Reads the vSezonskeStope view in TB and RedniBroj order.
    ''' </summary>
    Public Function UcitajSezonskeStope() As DSSezonskeStopePregled
        Dim cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConnString)
        Dim cm As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim ds As New DSSezonskeStopePregled

        Try
            cm.Connection = cn

            cm.CommandText = "SELECT * FROM vSezonskeStope Order By TB,RedniBroj"
            da.SelectCommand = cm
            da.Fill(ds.vSezonskeStope)

            Return ds
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            cn.Close()
            cn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Fills the excise view and, from the same command, the list of tariff numbers that carry an
    ''' excise code.
    ''' </summary>
    Public Function UcitajAkcize() As DSAkcizePregled
        Dim cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConnString)
        Dim cm As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim ds As New DSAkcizePregled

        Try
            cm.Connection = cn

            cm.CommandText = "SELECT * FROM vAkcize ORDER BY TB,RedniBroj"
            da.SelectCommand = cm
            da.Fill(ds.vAkcize)

            ' TB and ExBroj are joined into one string under the alias TB. Fill matches result
            ' columns to table columns by name, so the alias must match the AkcizeTB column. Rows
            ' whose SifraAkciza is NULL are excluded too, because NULL != '' is not true.
            cm.CommandText = "SELECT TB+ExBroj as TB FROM vCarinskaTarifa WHERE SifraAkciza!=''"
            ' SelectCommand still points to cm from the earlier assignment, so the new CommandText
            ' runs without setting it again.
            da.Fill(ds.AkcizeTB)

            Return ds
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            cn.Close()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Loads the whole Otrovi table, unsorted.
    ''' </summary>
    Public Function UcitajOtrove() As DSOtrovi
        Dim cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConnString)
        Dim cm As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim ds As New DSOtrovi

        Try
            cm.Connection = cn

            cm.CommandText = "SELECT * FROM Otrovi"
            da.SelectCommand = cm
            da.Fill(ds.Otrovi)

            Return ds
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            cn.Close()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Reads from the vZemljeEU view.
    ''' </summary>
    Public Function UcitajZemljeEU() As DSZemljeEU
        Dim cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConnString)
        Dim cm As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim ds As New DSZemljeEU

        Try
            cm.Connection = cn

            cm.CommandText = "SELECT * FROM vZemljeEU"
            da.SelectCommand = cm
            da.Fill(ds.vZemljeEU)

            Return ds
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            cn.Close()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Reads the ZemljeEAEU table directly, not through a view.
    ''' </summary>
    Public Function UcitajZemljeEAEU() As DSZemljeEAEU
        Dim cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConnString)
        Dim cm As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim ds As New DSZemljeEAEU

        Try
            cm.Connection = cn

            cm.CommandText = "SELECT * FROM ZemljeEAEU"
            da.SelectCommand = cm
            da.Fill(ds.ZemljeEAEU)

            Return ds
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            cn.Close()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the rows produced by the udf_EUPovlastica table-valued function for the given code,
    ''' sorted by TB and RedniBroj.
    ''' </summary>
    Public Function UcitajEUPovlastice(ByVal EUPovlastica As String) As DSEUPovlastica
        Dim cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConnString)
        Dim cm As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim ds As New DSEUPovlastica

        Try
            cm.Connection = cn

            ' The function is called in the FROM clause with the parameter, so SQL Server runs the
            ' filtering and the caller receives rows already limited to that code.
            cm.CommandText = "SELECT * FROM dbo.[udf_EUPovlastica] (@EUPovlastica) Order by TB,RedniBroj"
            ' Clearing is a no-op on this new command, but it guarantees @EUPovlastica is the only
            ' parameter sent.
            cm.Parameters.Clear()
            cm.Parameters.Add("@EUPovlastica", SqlDbType.VarChar).Value = EUPovlastica

            da.SelectCommand = cm
            da.Fill(ds.EUPovlastica)

            Return ds
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            cn.Close()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads the OrgJed table in one unfiltered query.
    ''' </summary>
    Public Function UcitajOrgJedinice() As DSOrgJed
        Dim cn As SqlClient.SqlConnection = New SqlClient.SqlConnection(ConnString)
        Dim cm As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter
        Dim ds As New DSOrgJed

        Try
            cm.Connection = cn

            cm.CommandText = "SELECT * FROM OrgJed"
            da.SelectCommand = cm
            da.Fill(ds.OrgJed)

            Return ds
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            cn.Close()
            cn.Dispose()
        End Try
    End Function
End Class
