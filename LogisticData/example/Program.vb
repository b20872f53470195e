''' <summary>
''' A console run of the user and org unit jobs against the SQL Server stand-in: it creates the
''' database (once) with the schema from LogisticData/sql, saves an org unit and two users,
''' logs one user in and shows a wrong password failing.
''' Port: first argument, else the environment variable LOGISTIKA_PORT, else 1433.
''' </summary>
Module Program

    Function Main(ByVal args() As String) As Integer
        ' The first argument wins over the environment variable; an empty variable counts as
        ' missing, so 1433 is used.
        Dim port As String = If(args.Length > 0, args(0), Environment.GetEnvironmentVariable("LOGISTIKA_PORT"))
        If String.IsNullOrEmpty(port) Then port = "1433"

        ' BazaPostoji and Izvrsi read these settings, so they are set before either runs.
        NazivBaze = "LogistikaPrimer"
        ConnStringMaster = "Data Source=127.0.0.1," & port & ";Initial Catalog=master;User ID=sa;Password=sa;Pooling=false"
        ConnString = "Data Source=127.0.0.1," & port & ";Initial Catalog=" & NazivBaze & ";User ID=sa;Password=sa;Pooling=false"

        ' The schema is applied only when the database is created, so later runs leave an existing
        ' database as it is even if the sql files change.
        If Not BazaPostoji() Then
            ' No file names: the server puts the files in its own data folder.
            Izvrsi(ConnStringMaster, "CREATE DATABASE " & NazivBaze)
            ' Batches run in order, each on its own connection; an exception in one stops the run,
            ' and the next run finds the database already there.
            For Each deo As String In DeloviSeme()
                Izvrsi(ConnString, deo)
            Next
            Console.WriteLine("Database " & NazivBaze & " created, schema applied.")
        Else
            Console.WriteLine("Database " & NazivBaze & " already there.")
        End If

        Dim orgJedinice As New clsOrgJedData
        orgJedinice.SnimiOrgJed(New clsOrgJed With {.OrgJedID = "BG01", .Naziv = "Carinsko skladiste", .Mesto = "Beograd", .OJNAPID = "1001", .IsCurrent = True})

        Dim korisnici As New clsKorisnikData
        korisnici.SnimiKorisnika(New clsKorisnik With {.KorisnikID = "1", .OrgJedID = "BG01", .Ime = "Ana", .Prezime = "Petrovic",
            .KorisnickoIme = "ana", .Lozinka = "ana123", .Uloga = 1, .BrojAgenta = "A-17", .PristupniKod = "", .SNSertifikat = ""})
        korisnici.SnimiKorisnika(New clsKorisnik With {.KorisnikID = "2", .OrgJedID = "BG01", .Ime = "Marko", .Prezime = "Jovanovic",
            .KorisnickoIme = "marko", .Lozinka = "marko456", .Uloga = 2, .BrojAgenta = "", .PristupniKod = "", .SNSertifikat = ""})

        ' Only the first row is read; an empty result throws here.
        Dim tekuca As DSOrgJed.OrgJedRow = orgJedinice.UcitajDefaultOrgJedinicu().OrgJed(0)
        Console.WriteLine("Current org unit: " & tekuca.OrgJedID & " " & tekuca.Naziv & ", " & tekuca.Mesto)

        Console.WriteLine("Users:")
        For Each red As DSKorisnik.vKorisnikRow In korisnici.UcitajKorisnike().vKorisnik
            Console.WriteLine("  " & red.KorisnikID & "  " & red.ImePrezime & "  (" & red.KorisnickoIme & ", role " & red.Uloga & ")")
        Next

        Dim nalog As DSKorisnik = korisnici.UcitajKorisnickiNalog("ana", "ana123")
        ' Login counts as successful only when exactly one row comes back.
        If nalog.vKorisnik.Count = 1 Then
            Console.WriteLine("Login ana/ana123: " & nalog.vKorisnik(0).Ime & " " & nalog.vKorisnik(0).Prezime & ", unit " & nalog.vKorisnik(0).OrgJedID & ", agent " & nalog.vKorisnik(0).BrojAgenta)
        Else
            Console.WriteLine("Login ana/ana123: not found")
        End If

        ' A wrong password is expected to return no rows.
        nalog = korisnici.UcitajKorisnickiNalog("ana", "pogresna")
        Console.WriteLine("Login ana/pogresna: " & If(nalog.vKorisnik.Count = 0, "no such user and password, login refused", "found (unexpected)"))
        Return 0
    End Function

    Private Function BazaPostoji() As Boolean
        Using konekcija As New SqlClient.SqlConnection(ConnStringMaster)
            konekcija.Open()
            Using komanda As New SqlClient.SqlCommand("SELECT COUNT(*) FROM sysdatabases WHERE name = @Naziv", konekcija)
                komanda.Parameters.Add("@Naziv", SqlDbType.NVarChar).Value = NazivBaze
                ' COUNT(*) comes back as an Integer, so any match means the database exists.
                Return CInt(komanda.ExecuteScalar()) > 0
            End Using
        End Using
    End Function

    Private Sub Izvrsi(ByVal konekcija As String, ByVal sql As String)
        Using veza As New SqlClient.SqlConnection(konekcija)
            veza.Open()
            Using komanda As New SqlClient.SqlCommand(sql, veza)
                komanda.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The batches of every file of LogisticData/sql in name order, cut at '|' as the updater
    ''' cuts its scripts.
    ''' </summary>
    Private Function DeloviSeme() As List(Of String)
        Dim koren As String = AppDomain.CurrentDomain.BaseDirectory
        ' Climbs from the program folder until one holds Logistic.sln; TrimEnd drops the trailing
        ' separator so GetDirectoryName moves up a level instead of returning the same folder.
        Do Until File.Exists(Path.Combine(koren, "Logistic.sln"))
            koren = Path.GetDirectoryName(koren.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Dim fajlovi() As String = Directory.GetFiles(Path.Combine(koren, "LogisticData", "sql"), "*.sql")
        ' Ordinal order compares character codes, so 10_a.sql sorts before 2_a.sql, and file names
        ' must be prefixed to run in the wanted order.
        Array.Sort(fajlovi, StringComparer.Ordinal)
        Dim delovi As New List(Of String)
        For Each fajl As String In fajlovi
            ' A '|' anywhere in a script ends a batch, and pieces holding only whitespace, such as
            ' the text after a final '|', are dropped.
            For Each deo As String In File.ReadAllText(fajl).Split("|"c)
                If deo.Trim() <> "" Then delovi.Add(deo)
            Next
        Next
        Return delovi
    End Function

End Module
