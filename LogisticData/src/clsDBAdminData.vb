' Administers SQL Server databases through the master connection string: it creates, restores,
' backs up and attaches databases and reads the server version. Database and file names cannot be
' parameters in these statements, so most commands are built as text. SqlIme brackets the
' identifiers and SqlTekst doubles quotes inside literals; only the attach passes its values as
' parameters. Each public method opens and closes its own connection, and the long-running ones
' raise CommandTimeout to 300 seconds. UcitajLokacijuBaze uses ConnString instead to list the
' files of the application database.
Imports System.Data.SqlClient
Imports Logistic.General

Public Class clsDBAdminData

    ''' <summary>
    ''' Creates NazivBaze with its data file at DBFajl and its log file at LogFajl, under the
    ''' logical names NazivBaze_Data and NazivBaze_Log. Each file starts at 1 MB and grows by 1
    ''' percent. The server resolves the paths, so they must be valid on the SQL Server machine, not
    ''' on the client.
    ''' </summary>
    Public Sub KreirajBazuPodataka(ByVal NazivBaze As String, ByVal DBFajl As String, ByVal LogFajl As String)
        Dim Konekcija As SqlConnection

        Try
            Dim Komanda As New SqlClient.SqlCommand

            Konekcija = New SqlConnection(ConnStringMaster)
            Konekcija.Open()

            Komanda.CommandTimeout = 300
            Komanda.Connection = Konekcija
            Komanda.CommandText = "CREATE DATABASE " & SqlIme(NazivBaze) & _
                " ON (NAME = '" & SqlTekst(NazivBaze) & "_Data',FILENAME = '" & SqlTekst(DBFajl) & "',SIZE = 1MB,FILEGROWTH = 1%)" & _
                " LOG ON (NAME = '" & SqlTekst(NazivBaze) & "_Log',FILENAME = '" & SqlTekst(LogFajl) & "',SIZE = 1MB,FILEGROWTH = 1%)"

            Komanda.ExecuteNonQuery()
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            Konekcija.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Restores a backup file over NazivBaze and moves its files to DataFajl and LogFajl. It first
    ''' reads the backup's file list and takes row 0's logical name as the data file and row 1's as
    ''' the log file. The backup must therefore list at least two files in that order; with fewer
    ''' rows an error is raised before any restore starts.
    ''' </summary>
    Public Sub RestoreBazePodataka(ByVal NazivBaze As String, ByVal PutanjaBakFajla As String, ByVal DataFajl As String, ByVal LogFajl As String)
        Dim Komanda As New SqlCommand
        Dim Adapter As New SqlDataAdapter
        Dim ListaFajlova As New DataTable
        Dim Konekcija As New SqlConnection(ConnStringMaster)

        Try

            Konekcija.Open()
            Komanda.Connection = Konekcija
            Komanda.CommandTimeout = 300

            Komanda.CommandText = "RESTORE FILELISTONLY FROM DISK = '" & SqlTekst(PutanjaBakFajla.Trim) & "'"
            Adapter.SelectCommand = Komanda
            Adapter.Fill(ListaFajlova)
            Adapter.Dispose()

            Komanda.Connection.Close()

            Dim DataFajlNaziv As String = ""
            Dim DataLogNaziv As String = ""

            DataFajlNaziv = ListaFajlova.Rows(0).Item("LogicalName").ToString.Trim
            DataLogNaziv = ListaFajlova.Rows(1).Item("LogicalName").ToString.Trim

            ' An existing database is first set to SINGLE_USER WITH ROLLBACK IMMEDIATE, which
            ' disconnects other sessions and rolls back their work so the restore can replace it.
            ' A database that does not exist yet skips that step, and MULTI_USER is set at the end
            ' in either case.
            Komanda.CommandText = "IF EXISTS (SELECT * FROM Master.dbo.sysdatabases WHERE name = '" & SqlTekst(NazivBaze) & "') " & _
                                    "BEGIN ALTER DATABASE " & SqlIme(NazivBaze) & " SET SINGLE_USER WITH ROLLBACK IMMEDIATE " & _
                                    "END RESTORE DATABASE " & SqlIme(NazivBaze) & " FROM DISK = '" & SqlTekst(PutanjaBakFajla.Trim) & _
                                    "' With Move '" & SqlTekst(DataFajlNaziv.Trim) & "' TO '" & SqlTekst(DataFajl) & "', Move '" & SqlTekst(DataLogNaziv.Trim) & _
                                    "' TO '" & SqlTekst(LogFajl) & "' " & _
                                    "ALTER DATABASE " & SqlIme(NazivBaze) & " SET MULTI_USER"

            Komanda.Connection.Open()
            Komanda.ExecuteNonQuery()

        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            Konekcija.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the server version as major.minor by casting the first four characters of
    ''' SERVERPROPERTY('productversion') to numeric(4,2). For example, a string starting 12.3 gives
    ''' 12.30, while a one-digit major such as 9.00 keeps two minor digits.
    ''' </summary>
    Public Function GetSQLVersion() As Decimal
        Dim Komanda As New SqlClient.SqlCommand
        Dim Verzija As Decimal
        Dim Konekcija As New SqlConnection(ConnStringMaster)

        Try

            Konekcija.Open()
            Komanda.Connection = Konekcija
            Komanda.CommandText = "declare @sqlVers numeric(4,2)" & _
                                    "select @sqlVers = left(cast(serverproperty('productversion') as varchar), 4) " & _
                                    "select @sqlVers"

            Verzija = Komanda.ExecuteScalar

            Return Verzija

        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            Konekcija.Close()
        End Try
    End Function

    ''' <summary>
    ''' Truncates and shrinks NazivBaze, then backs it up to NazivFajla. The backup goes through a
    ''' dump device named Backup plus the database name, registered for this backup and dropped
    ''' afterwards. SHRINKFILE targets 1 MB, and SHRINKDATABASE is asked to leave 25 percent free
    ''' space.
    ''' </summary>
    Public Sub BackUpBazePodataka(ByVal NazivBaze As String, ByVal NazivFajla As String)
        Dim Komanda As New SqlClient.SqlCommand
        Dim Konekcija As New SqlConnection(ConnStringMaster)

        Try

            Konekcija.Open()
            Komanda.Connection = Konekcija

            Komanda.CommandTimeout = 300
            ' USE switches the batch to NazivBaze so the shrink commands act on it, and file 2 is
            ' that database's log file.
            Komanda.CommandText = "USE " & SqlIme(NazivBaze) & " BACKUP LOG " & SqlIme(NazivBaze) & " WITH TRUNCATE_ONLY " & _
                " DBCC SHRINKFILE (2,1) DBCC SHRINKDATABASE (" & SqlIme(NazivBaze) & ",25) " & _
                " EXEC sp_addumpdevice 'disk', 'Backup" & SqlTekst(NazivBaze) & "', '" & SqlTekst(NazivFajla) & "'" & _
                " BACKUP DATABASE " & SqlIme(NazivBaze) & " TO " & SqlIme("Backup" & NazivBaze) & "" & _
                " EXEC sp_dropdevice 'Backup" & SqlTekst(NazivBaze) & "'"

            Komanda.ExecuteNonQuery()

        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            Konekcija.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Same sequence as BackUpBazePodataka without the BACKUP LOG WITH TRUNCATE_ONLY step; the log
    ''' file is still shrunk to 1 MB before the backup.
    ''' </summary>
    Public Sub BackUpBazePodataka2008(ByVal NazivBaze As String, ByVal NazivFajla As String)
        Dim Komanda As New SqlClient.SqlCommand
        Dim Konekcija As New SqlConnection(ConnStringMaster)

        Try

            Konekcija.Open()
            Komanda.Connection = Konekcija

            Komanda.CommandTimeout = 300
            Komanda.CommandText = "USE " & SqlIme(NazivBaze) & " DBCC SHRINKFILE (2,1) " & _
                                  "DBCC SHRINKDATABASE (" & SqlIme(NazivBaze) & ",25)  " & _
                                  "EXEC sp_addumpdevice 'disk', 'Backup" & SqlTekst(NazivBaze) & "', '" & SqlTekst(NazivFajla) & "'" & _
                                  " BACKUP DATABASE " & SqlIme(NazivBaze) & " TO " & SqlIme("Backup" & NazivBaze) & "" & _
                                  " EXEC sp_dropdevice 'Backup" & SqlTekst(NazivBaze) & "'"

            Komanda.ExecuteNonQuery()

        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            Konekcija.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Attaches existing data and log files as NazivBaze via sp_attach_db. Because sp_attach_db is
    ''' a procedure, the names can be sent as parameters and need no escaping.
    ''' </summary>
    Public Sub AttachBazePodataka(ByVal NazivBaze As String, ByVal MDFFajl As String, ByVal LDFFajl As String)
        Dim Komanda As New SqlClient.SqlCommand
        Dim Konekcija As New SqlConnection(ConnStringMaster)

        Try

            Konekcija.Open()
            Komanda.Connection = Konekcija
            Komanda.CommandTimeout = 300

            Komanda.CommandText = "USE Master EXEC sp_attach_db @dbname = @NazivBaze, @filename1 = @MDFFajl, " & _
                                  "@filename2 = @LDFFajl"
            Komanda.Parameters.Clear()
            Komanda.Parameters.Add("@NazivBaze", SqlDbType.NVarChar).Value = NazivBaze
            Komanda.Parameters.Add("@MDFFajl", SqlDbType.NVarChar).Value = MDFFajl
            Komanda.Parameters.Add("@LDFFajl", SqlDbType.NVarChar).Value = LDFFajl

            Komanda.ExecuteNonQuery()

        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            Konekcija.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the name column of the second row from UcitajLokacijuBaze, taken as the log file's
    ''' logical name. The database must have at least two files.
    ''' </summary>
    Private Function VratiNazivLogFajla() As String
        Dim Tabela As DataTable

        Tabela = Me.UcitajLokacijuBaze

        Return Trim(Tabela.Rows(1).Item("name"))
    End Function

    ''' <summary>
    ''' Lists the logical name and physical path of each file of the database ConnString points to,
    ''' read from SysFiles. There is no Catch, so errors reach the caller unchanged after the
    ''' Finally cleanup.
    ''' </summary>
    Public Function UcitajLokacijuBaze() As DataTable
        Dim Tabela As New DataTable
        Dim Adapter As New SqlDataAdapter
        Dim Konekcija As New SqlConnection(ConnString)
        Dim Komanda As New SqlCommand

        Komanda.Connection = Konekcija
        Komanda.CommandText = "SELECT name,filename FROM SysFiles"

        Try
            Adapter.SelectCommand = Komanda
            Adapter.Fill(Tabela)

            Return Tabela
        Finally
            Adapter.Dispose()
            Komanda.Dispose()
            Konekcija.Close()
            Konekcija.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Quotes an identifier for SQL Server by wrapping it in brackets and doubling any closing
    ''' bracket, so a]b becomes [a]]b].
    ''' </summary>
    Private Function SqlIme(ByVal Naziv As String) As String
        Return "[" & Replace(Naziv, "]", "]]") & "]"
    End Function

    ''' <summary>
    ''' Escapes text for a single-quoted literal by doubling quotes, so it's becomes it''s; the
    ''' caller supplies the surrounding quotes.
    ''' </summary>
    Private Function SqlTekst(ByVal Tekst As String) As String
        Return Replace(Tekst, "'", "''")
    End Function

End Class
