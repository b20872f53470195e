' Stands in for SQL Server (see README): the engine's DDL (tables, views, procedures, functions,
' indexes) and administration (CREATE DATABASE with files, BACKUP/RESTORE as SQLite copies, dump
' devices, sp_attach_db, DBCC SHRINK*, ALTER DATABASE SET, the system tables the project reads).
Option Strict On
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports Microsoft.Data.Sqlite
Imports Microsoft.SqlServer.TransactSql.ScriptDom

Partial Public Class Motor

    Private Shared Function TekstNaredbe(s As TSqlFragment) As String
        Dim sb As New StringBuilder
        For i = s.FirstTokenIndex To s.LastTokenIndex
            sb.Append(s.ScriptTokenStream(i).Text)
        Next
        Return sb.ToString()
    End Function

    Private Sub Sql(k As Kontekst, tekst As String, ParamArray vrednosti() As Object)
        Using c = k.St.Konekcija.CreateCommand()
            c.Transaction = k.St.Transakcija
            c.CommandText = tekst
            For i = 0 To vrednosti.Length - 1
                c.Parameters.AddWithValue("$" & (i + 1), If(vrednosti(i), DBNull.Value))
            Next
            c.ExecuteNonQuery()
        End Using
    End Sub

    Private Function Postoji(k As Kontekst, ime As String, vrsta As String) As Boolean
        If vrsta = "table" OrElse vrsta = "view" Then Return Upit2(k, "SELECT 1 FROM sqlite_master WHERE type = $1 AND name = $2 COLLATE NOCASE", vrsta, ime).Count > 0
        Return Upit2(k, "SELECT 1 FROM __objekti WHERE ime = $1 AND vrsta = $2", ime, vrsta).Count > 0
    End Function

    Private Sub Sacuvaj(k As Kontekst, ime As String, vrsta As String, tekst As String, nov As Boolean)
        If nov AndAlso Upit2(k, "SELECT 1 FROM __objekti WHERE ime = $1", ime).Count > 0 Then
            Throw New GreskaSrv(2714, "There is already an object named '" & ime & "' in the database.")
        End If
        Sql(k, "INSERT OR REPLACE INTO __objekti VALUES ($1, $2, $3)", ime, vrsta, tekst)
    End Sub

    ''' <summary>A column of CREATE TABLE / ALTER TABLE ADD in SQLite's form. Identity: the sole primary
    ''' key becomes SQLite's AUTOINCREMENT rowid; triggers are what else it needs.</summary>
    Private Function Kolona(cd As ColumnDefinition, tabela As String, pk As UniqueConstraintDefinition, p As Prevodilac, k As Kontekst, okidaci As List(Of String)) As String
        Dim ime = cd.ColumnIdentifier.Value
        Dim tip = If(cd.DataType Is Nothing, "timestamp", Prevodilac.TekstTipa(cd.DataType))
        Dim kol = TipIz(tip)
        Dim telo = "UPDATE __dbts SET v = v + 1; UPDATE " & Prevodilac.Q(tabela) & " SET " & Prevodilac.Q(ime) & " = (SELECT v FROM __dbts) WHERE rowid = NEW.rowid;"
        If kol.Tip = "timestamp" Then
            okidaci.Add("CREATE TRIGGER " & Prevodilac.Q("__rvi_" & tabela & "_" & ime) & " AFTER INSERT ON " & Prevodilac.Q(tabela) & " BEGIN " & telo & " END")
            okidaci.Add("CREATE TRIGGER " & Prevodilac.Q("__rvu_" & tabela & "_" & ime) & " AFTER UPDATE ON " & Prevodilac.Q(tabela) & " BEGIN " & telo & " END")
        End If
        If cd.IdentityOptions IsNot Nothing Then
            Dim pocetak = If(cd.IdentityOptions.IdentitySeed Is Nothing, 1D, Broj(Vrednost(cd.IdentityOptions.IdentitySeed, k)))
            Dim korak = If(cd.IdentityOptions.IdentityIncrement Is Nothing, 1D, Broj(Vrednost(cd.IdentityOptions.IdentityIncrement, k)))
            Dim jedini = cd.Constraints.OfType(Of UniqueConstraintDefinition)().Any(Function(u) u.IsPrimaryKey) OrElse
                (pk IsNot Nothing AndAlso pk.Columns.Count = 1 AndAlso String.Equals(pk.Columns(0).Column.MultiPartIdentifier.Identifiers.Last().Value, ime, StringComparison.OrdinalIgnoreCase))
            okidaci.Add("INSERT INTO __kolone VALUES ('" & tabela.Replace("'", "''") & "', '" & ime.Replace("'", "''") & "', '" & tip & "')")
            ' When the identity column is not the sole primary key or its increment is not 1, the
            ' trigger below takes max + increment, so values freed by deleting the highest rows
            ' are given out again; SQL Server's identity keeps counting past deleted rows.
            If jedini AndAlso korak = 1 Then
                If pocetak <> 1 Then okidaci.Add("INSERT INTO sqlite_sequence (name, seq) VALUES ('" & tabela.Replace("'", "''") & "', " & (pocetak - 1).ToString(CultureInfo.InvariantCulture) & ")")
                Return Prevodilac.Q(ime) & " integer PRIMARY KEY AUTOINCREMENT"
            End If
            okidaci.Add("CREATE TRIGGER " & Prevodilac.Q("__id_" & tabela) & " AFTER INSERT ON " & Prevodilac.Q(tabela) & " WHEN NEW." & Prevodilac.Q(ime) & " IS NULL BEGIN UPDATE " &
                        Prevodilac.Q(tabela) & " SET " & Prevodilac.Q(ime) & " = (SELECT ifnull(max(" & Prevodilac.Q(ime) & ") + " & korak.ToString(CultureInfo.InvariantCulture) & ", " &
                        pocetak.ToString(CultureInfo.InvariantCulture) & ") FROM " & Prevodilac.Q(tabela) & ") WHERE rowid = NEW.rowid; END")
            Return Prevodilac.Q(ime) & " integer" & If(jedini, " PRIMARY KEY", "")
        End If
        Dim sb As New StringBuilder(Prevodilac.Q(ime) & " " & Prevodilac.Deklaracija(tip))
        For Each c In cd.Constraints
            Select Case True
                Case TypeOf c Is NullableConstraintDefinition
                    ' A rowversion gets its value from the trigger after the row is in.
                    If Not DirectCast(c, NullableConstraintDefinition).Nullable AndAlso kol.Tip <> "timestamp" Then sb.Append(" NOT NULL")
                Case TypeOf c Is UniqueConstraintDefinition
                    sb.Append(If(DirectCast(c, UniqueConstraintDefinition).IsPrimaryKey, " PRIMARY KEY", " UNIQUE"))
                Case TypeOf c Is ForeignKeyConstraintDefinition
                    sb.Append(" REFERENCES " & StraniKljuc(DirectCast(c, ForeignKeyConstraintDefinition)))
            End Select
        Next
        If cd.DefaultConstraint IsNot Nothing Then sb.Append(" DEFAULT (" & p.Prevedi(cd.DefaultConstraint.Expression) & ")")
        If {"varchar", "nvarchar", "char", "nchar", "text", "ntext"}.Contains(kol.Tip) Then
            ' SQL Server's default collation ignores case; a declared _CS_ collation does not.
            sb.Append(If(cd.Collation IsNot Nothing AndAlso cd.Collation.Value.ToUpperInvariant().Contains("_CS"), " COLLATE BINARY", " COLLATE SRV"))
        End If
        Return sb.ToString()
    End Function

    Private Shared Function StraniKljuc(fk As ForeignKeyConstraintDefinition) As String
        Dim kolone = fk.ReferencedTableColumns.Select(Function(c) Prevodilac.Q(c.Value)).ToList()
        Return Prevodilac.Q(fk.ReferenceTableName.BaseIdentifier.Value) & If(kolone.Count = 0, "", " (" & String.Join(", ", kolone) & ")") &
            If(fk.DeleteAction = DeleteUpdateAction.Cascade, " ON DELETE CASCADE", "") & If(fk.UpdateAction = DeleteUpdateAction.Cascade, " ON UPDATE CASCADE", "")
    End Function

    ''' <summary>CREATE/ALTER/DROP of tables, views, procedures, functions and indexes.</summary>
    Private Sub Ddl(s As TSqlStatement, k As Kontekst)
        k.St.Vrsta = Nothing
        Dim p As New Prevodilac(Me, k)
        Dim okidaci As New List(Of String)
        Select Case True
            Case TypeOf s Is CreateTableStatement
                Dim ct = DirectCast(s, CreateTableStatement)
                Dim ime = ct.SchemaObjectName.BaseIdentifier.Value
                Dim pk = ct.Definition.TableConstraints.OfType(Of UniqueConstraintDefinition)().FirstOrDefault(Function(u) u.IsPrimaryKey)
                Dim delovi = ct.Definition.ColumnDefinitions.Select(Function(cd) Kolona(cd, ime, pk, p, k, okidaci)).ToList()
                Dim rowidPk = delovi.Any(Function(d) d.Contains(" PRIMARY KEY"))
                For Each c In ct.Definition.TableConstraints
                    Dim u = TryCast(c, UniqueConstraintDefinition)
                    If u IsNot Nothing AndAlso Not (u.IsPrimaryKey AndAlso rowidPk) Then
                        delovi.Add(If(u.IsPrimaryKey, "PRIMARY KEY (", "UNIQUE (") & String.Join(", ", u.Columns.Select(Function(x) Prevodilac.Q(x.Column.MultiPartIdentifier.Identifiers.Last().Value))) & ")")
                    ElseIf TypeOf c Is ForeignKeyConstraintDefinition Then
                        Dim fk = DirectCast(c, ForeignKeyConstraintDefinition)
                        delovi.Add("FOREIGN KEY (" & String.Join(", ", fk.Columns.Select(Function(x) Prevodilac.Q(x.Value))) & ") REFERENCES " & StraniKljuc(fk))
                    End If
                Next
                Sql(k, "CREATE TABLE " & Prevodilac.Q(ime) & " (" & String.Join(", ", delovi) & ")")
                ' Dates written as literals ('20240101', '2024-01-02 10:11') are kept in one sortable form.
                Dim datumi = ct.Definition.ColumnDefinitions.Where(Function(cd) cd.DataType IsNot Nothing AndAlso TipIz(Prevodilac.TekstTipa(cd.DataType)).Tip = "datetime").
                    Select(Function(cd) Prevodilac.Q(cd.ColumnIdentifier.Value) & " = srv_cast(" & Prevodilac.Q(cd.ColumnIdentifier.Value) & ", 'datetime', NULL)").ToList()
                If datumi.Count > 0 Then
                    For Each dogadjaj In {"INSERT", "UPDATE"}
                        okidaci.Add("CREATE TRIGGER " & Prevodilac.Q("__dt" & dogadjaj & "_" & ime) & " AFTER " & dogadjaj & " ON " & Prevodilac.Q(ime) & " BEGIN UPDATE " &
                                    Prevodilac.Q(ime) & " SET " & String.Join(", ", datumi) & " WHERE rowid = NEW.rowid; END")
                    Next
                End If
            Case TypeOf s Is AlterTableAddTableElementStatement
                Dim at = DirectCast(s, AlterTableAddTableElementStatement)
                Dim ime = at.SchemaObjectName.BaseIdentifier.Value
                For Each cd In at.Definition.ColumnDefinitions
                    Sql(k, "ALTER TABLE " & Prevodilac.Q(ime) & " ADD COLUMN " & Kolona(cd, ime, Nothing, p, k, okidaci))
                Next
            Case TypeOf s Is AlterTableDropTableElementStatement
                Dim at = DirectCast(s, AlterTableDropTableElementStatement)
                For Each e In at.AlterTableDropTableElements.Where(Function(x) x.TableElementType = TableElementType.Column)
                    ' Only DROP COLUMN elements are carried out; a DROP CONSTRAINT or any other
                    ' element in the same statement is passed over silently, where SQL Server
                    ' drops it.
                    Sql(k, "ALTER TABLE " & Prevodilac.Q(at.SchemaObjectName.BaseIdentifier.Value) & " DROP COLUMN " & Prevodilac.Q(e.Name.Value))
                Next
            Case TypeOf s Is ViewStatementBody
                Dim v = DirectCast(s, ViewStatementBody)
                Dim ime = v.SchemaObjectName.BaseIdentifier.Value
                Dim nov = TypeOf s Is CreateViewStatement
                If Not nov Then Sql(k, "DROP VIEW IF EXISTS " & Prevodilac.Q(ime))
                Sacuvaj(k, ime, "V", TekstNaredbe(s), nov)
                Sql(k, "CREATE VIEW " & Prevodilac.Q(ime) & If(v.Columns.Count = 0, "", " (" & String.Join(", ", v.Columns.Select(Function(c) Prevodilac.Q(c.Value))) & ")") &
                    " AS " & p.Prevedi(v.SelectStatement))
                Sql(k, "DELETE FROM __kolone WHERE objekat = $1", ime)
                Dim nag = p.Nagovestaji(v.SelectStatement, True)
                If nag IsNot Nothing AndAlso v.Columns.Count = 0 Then
                    For Each n In nag.Where(Function(x) x.Item1 <> "" AndAlso x.Item2 IsNot Nothing)
                        Sql(k, "INSERT INTO __kolone VALUES ($1, $2, $3)", ime, n.Item1, TekstTipa(n.Item2))
                    Next
                End If
            Case TypeOf s Is ProcedureStatementBody
                Dim pr = DirectCast(s, ProcedureStatementBody)
                ' Sacuvaj uses INSERT OR REPLACE when the flag is false, so ALTER VIEW, ALTER
                ' PROCEDURE or ALTER FUNCTION on a name that does not exist simply creates it
                ' here, whereas SQL Server fails with error 208.
                Sacuvaj(k, pr.ProcedureReference.Name.BaseIdentifier.Value, "P", TekstNaredbe(s), TypeOf s Is CreateProcedureStatement)
            Case TypeOf s Is FunctionStatementBody
                Dim f = DirectCast(s, FunctionStatementBody)
                Sacuvaj(k, f.Name.BaseIdentifier.Value, If(TypeOf f.ReturnType Is SelectFunctionReturnType, "IF", "FN"), TekstNaredbe(s), TypeOf s Is CreateFunctionStatement)
            Case TypeOf s Is DropObjectsStatement
                Dim d = DirectCast(s, DropObjectsStatement)
                Dim vrsta = If(TypeOf s Is DropTableStatement, "table", If(TypeOf s Is DropViewStatement, "view", If(TypeOf s Is DropProcedureStatement, "P", If(TypeOf s Is DropFunctionStatement, "F", ""))))
                ' DROP statements for other object kinds, such as indexes or triggers, end in
                ' error 102 here, while SQL Server runs them.
                If vrsta = "" Then Throw New GreskaSrv(102, "The stand-in does not run " & s.GetType().Name & ".")
                For Each o In d.Objects
                    Dim ime = o.BaseIdentifier.Value
                    Dim ima = If(vrsta = "F", Postoji(k, ime, "IF") OrElse Postoji(k, ime, "FN"), Postoji(k, ime, vrsta))
                    If Not ima Then
                        If d.IsIfExists Then Continue For
                        Dim naziv = If(vrsta = "P", "procedure", If(vrsta = "F", "function", vrsta))
                        Throw New GreskaSrv(3701, "Cannot drop the " & naziv & " '" & ime & "', because it does not exist or you do not have permission.", 11)
                    End If
                    If vrsta = "table" OrElse vrsta = "view" Then Sql(k, "DROP " & vrsta.ToUpperInvariant() & " " & Prevodilac.Q(ime))
                    If vrsta <> "table" Then Sql(k, "DELETE FROM __objekti WHERE ime = $1", ime)
                    Sql(k, "DELETE FROM __kolone WHERE objekat = $1", ime)
                Next
        End Select
        For Each o In okidaci
            Sql(k, o)
        Next
    End Sub

    ' ---- system tables ----

    ''' <summary>The SQL of a system table the project reads, or Nothing for a user table.</summary>
    Friend Function SistemskaTabela(ime As String) As String
        Select Case ime.ToLowerInvariant()
            Case "sysfiles"
                ' Only three of the sysfiles columns are given. Size, growth and status columns
                ' that SQL Server has are absent.
                Return "SELECT fileid, LogicalName AS name, PhysicalName AS filename FROM __fajlovi"
            Case "sysdatabases"
                Using m = OtvoriMaster()
                    ' Only master and the databases in baze are listed, with user dbids starting
                    ' at 5. tempdb, model and msdb, which SQL Server lists as 2 to 4, are missing.
                    Dim r = Upit(m, "SELECT 'master', 1, $1 UNION ALL SELECT ime, rowid + 4, fajl FROM baze", Path.Combine(Folder, "master.db"))
                    Return Redovi({"name", "dbid", "filename"}, r)
                End Using
            Case "backupset"
                Using m = OtvoriMaster()
                    Return Redovi({"database_name", "backup_start_date", "backup_finish_date", "type", "physical_device_name"},
                                  Upit(m, "SELECT database_name, backup_start_date, backup_finish_date, type, physical_device_name FROM backupset"))
                End Using
        End Select
        Return Nothing
    End Function

    ''' <summary>Rows read elsewhere (from master) as a SELECT of literals.</summary>
    Private Shared Function Redovi(imena As String(), podaci As List(Of Object())) As String
        Dim lit = Function(v As Object) As String
                      If v Is Nothing OrElse v Is DBNull.Value Then Return "NULL"
                      If TypeOf v Is String Then Return "'" & CStr(v).Replace("'", "''") & "' COLLATE SRV"
                      Return Convert.ToString(v, CultureInfo.InvariantCulture)
                  End Function
        If podaci.Count = 0 Then Return "SELECT " & String.Join(", ", imena.Select(Function(i) "NULL AS " & i)) & " WHERE 0"
        Return String.Join(" UNION ALL ", podaci.Select(Function(r) "SELECT " & String.Join(", ", imena.Select(Function(ime, i) lit(r(i)) & " AS " & ime))))
    End Function

    ' ---- administration ----

    ''' <summary>A file name as given, or, for a Windows path, the same file name in the data folder.</summary>
    Friend Function Putanja(p As String) As String
        p = p.Trim()
        If p.Contains("\"c) OrElse (p.Length > 1 AndAlso p(1) = ":"c) Then Return Path.Combine(Folder, p.Substring(p.LastIndexOfAny({"\"c, "/"c}) + 1))
        Return If(Path.IsPathRooted(p), p, Path.Combine(Folder, p))
    End Function

    Private Function Tekst(v As Object) As String
        If TypeOf v Is IdentifierOrValueExpression Then
            Dim iv = DirectCast(v, IdentifierOrValueExpression)
            If iv.Identifier IsNot Nothing Then Return iv.Identifier.Value
            v = iv.ValueExpression
        End If
        If TypeOf v Is Identifier Then Return DirectCast(v, Identifier).Value
        If TypeOf v Is Literal Then Return DirectCast(v, Literal).Value
        Return Nothing
    End Function

    Private Function TekstIzraza(v As ScalarExpression, k As Kontekst) As String
        If TypeOf v Is Literal Then Return DirectCast(v, Literal).Value
        Return Convert.ToString(Vrednost(v, k), CultureInfo.InvariantCulture)
    End Function

    Private Sub Registruj(ime As String, fajl As String)
        Using m = OtvoriMaster()
            Izvrsi(m, "INSERT OR REPLACE INTO baze VALUES ($1, $2)", ime, fajl)
        End Using
    End Sub

    ''' <summary>The file a backup goes to or comes from: a disk path or a dump device.</summary>
    Private Function FajlUredjaja(d As DeviceInfo, k As Kontekst) As String
        If d.DeviceType = DeviceType.Disk Then Return Putanja(TekstIzraza(d.PhysicalDevice, k))
        Dim ime = If(d.LogicalDevice Is Nothing, TekstIzraza(d.PhysicalDevice, k), Tekst(d.LogicalDevice))
        Using m = OtvoriMaster()
            Dim r = Upit(m, "SELECT fajl FROM uredjaji WHERE ime = $1", ime)
            If r.Count = 0 Then Throw New GreskaSrv(3206, "Backup device '" & ime & "' does not exist. To view existing backup devices, use the sys.backup_devices catalog view.")
            Return CStr(r(0)(0))
        End Using
    End Function

    Private Function PostojecaBaza(ime As String) As String
        Dim fajl = FajlBaze(ime)
        If fajl Is Nothing Then Throw New GreskaSrv(911, "Database '" & ime & "' does not exist. Make sure that the name is entered correctly.")
        Return fajl
    End Function

    Private Function Admin(s As TSqlStatement, k As Kontekst) As Boolean
        Select Case True
            Case TypeOf s Is CreateDatabaseStatement
                Dim cd = DirectCast(s, CreateDatabaseStatement)
                Dim ime = cd.DatabaseName.Value
                If FajlBaze(ime) IsNot Nothing Then Throw New GreskaSrv(1801, "Database '" & ime & "' already exists. Choose a different database name.")
                Dim fajl = Path.Combine(Folder, ime & ".mdf"), logFajl As String = Nothing
                Dim logicno = ime, logicnoLog = ime & "_log"
                Dim citaj = Sub(fd As FileDeclaration, ByRef l As String, ByRef f As String)
                                For Each o In fd.Options
                                    If TypeOf o Is NameFileDeclarationOption Then l = Tekst(DirectCast(o, NameFileDeclarationOption).LogicalFileName)
                                    If TypeOf o Is FileNameFileDeclarationOption Then f = Putanja(DirectCast(o, FileNameFileDeclarationOption).OSFileName.Value)
                                Next
                            End Sub
                Dim prvi = cd.FileGroups.SelectMany(Function(g) g.FileDeclarations).FirstOrDefault()
                If prvi IsNot Nothing Then citaj(prvi, logicno, fajl)
                If cd.LogOn.Count > 0 Then citaj(cd.LogOn(0), logicnoLog, logFajl)
                For Each f In {fajl, logFajl}.Where(Function(x) x IsNot Nothing AndAlso Not Directory.Exists(Path.GetDirectoryName(x)))
                    Throw New GreskaSrv(5133, "Directory lookup for the file """ & f & """ failed with the operating system error 3(The system cannot find the path specified.).")
                Next
                If File.Exists(fajl) Then Throw New GreskaSrv(5170, "Cannot create file '" & fajl & "' because it already exists. Change the file path or the file name, and retry the operation.")
                logFajl = If(logFajl, Path.Combine(Folder, ime & "_log.ldf"))
                ' SQLite keeps no separate log; the file is there as SQL Server would leave it.
                If Not File.Exists(logFajl) Then File.WriteAllBytes(logFajl, {})
                Using b = Otvori(fajl)
                    Pripremi(b, logicno, fajl, logFajl)
                    Izvrsi(b, "UPDATE __fajlovi SET LogicalName = $1 WHERE fileid = 2", logicnoLog)
                End Using
                Registruj(ime, fajl)
            Case TypeOf s Is AlterDatabaseStatement
                ' SINGLE_USER / MULTI_USER and other options: accepted; sessions here never block a restore.
                PostojecaBaza(DirectCast(s, AlterDatabaseStatement).DatabaseName.Value)
            Case TypeOf s Is BackupTransactionLogStatement
                ' WITH TRUNCATE_ONLY: SQLite keeps no log to truncate.
                PostojecaBaza(Tekst(DirectCast(s, BackupTransactionLogStatement).DatabaseName))
            Case TypeOf s Is BackupDatabaseStatement
                Dim b = DirectCast(s, BackupDatabaseStatement)
                Dim ime = Tekst(b.DatabaseName)
                Dim izvor = PostojecaBaza(ime)
                Dim pocetak = DateTime.Now
                ' Only the first device is used and any existing file is deleted first. SQL Server
                ' stripes a backup over every listed device, and by default appends to existing
                ' media instead of replacing it.
                Dim cilj = FajlUredjaja(b.Devices(0), k)
                If Not Directory.Exists(Path.GetDirectoryName(cilj)) Then
                    Throw New GreskaSrv(3201, "Cannot open backup device '" & cilj & "'. Operating system error 3(The system cannot find the path specified.).")
                End If
                If File.Exists(cilj) Then File.Delete(cilj)
                Using iz = Otvori(izvor), u = Otvori(cilj)
                    iz.BackupDatabase(u)
                End Using
                Using m = OtvoriMaster()
                    Izvrsi(m, "INSERT INTO backupset VALUES ($1, $2, $3, 'D', $4)", ime, pocetak.ToString(FormatDatuma, CultureInfo.InvariantCulture),
                           DateTime.Now.ToString(FormatDatuma, CultureInfo.InvariantCulture), cilj)
                End Using
            Case TypeOf s Is RestoreStatement
                Restore(DirectCast(s, RestoreStatement), k)
            Case TypeOf s Is DbccStatement
                Dim d = DirectCast(s, DbccStatement)
                If d.Command <> DbccCommand.ShrinkFile AndAlso d.Command <> DbccCommand.ShrinkDatabase Then Return False
                If k.St.Transakcija Is Nothing Then
                    Using c = k.St.Konekcija.CreateCommand()
                        c.CommandText = "PRAGMA wal_checkpoint(TRUNCATE); VACUUM"
                        c.ExecuteNonQuery()
                    End Using
                End If
            Case Else
                Return False
        End Select
        Return True
    End Function

    Private Sub Restore(r As RestoreStatement, k As Kontekst)
        Dim izvor = FajlUredjaja(r.Devices(0), k)
        If Not File.Exists(izvor) Then Throw New GreskaSrv(3201, "Cannot open backup device '" & izvor & "'. Operating system error 2(The system cannot find the file specified.).")
        Dim fajlovi As List(Of Object())
        Using b = Otvori(izvor)
            ' For a log file this reports 'PRIMARY' as its file group and 0 as MaxSize. SQL Server
            ' gives NULL as the log file's group and the file's real limit. It also returns many
            ' more FILELISTONLY columns than the seven built below.
            fajlovi = Upit(b, "SELECT LogicalName, PhysicalName, Type, 'PRIMARY', page_count * page_size, 0, fileid FROM __fajlovi, pragma_page_count, pragma_page_size ORDER BY fileid")
        End Using
        If r.Kind = RestoreStatementKind.FileListOnly Then
            Dim skup As New IzlazSkup
            For Each t In {"LogicalName:nvarchar(128)", "PhysicalName:nvarchar(260)", "Type:char(1)", "FileGroupName:nvarchar(128)", "Size:decimal(20,0)", "MaxSize:decimal(20,0)", "FileId:bigint"}
                Dim kol = TipIz(t.Split(":"c)(1))
                kol.Ime = t.Split(":"c)(0)
                skup.Kolone.Add(kol)
            Next
            For Each red In fajlovi
                skup.Redovi.Add(red.Select(Function(v, i) UTip(v, skup.Kolone(i))).ToArray())
            Next
            k.Izlaz.Add(skup)
            Return
        End If
        Dim ime = Tekst(r.DatabaseName)
        Dim putanje = fajlovi.ToDictionary(Function(f) CStr(f(0)), Function(f) CStr(f(1)), StringComparer.OrdinalIgnoreCase)
        For Each o In r.Options.OfType(Of MoveRestoreOption)()
            putanje(TekstIzraza(o.LogicalFileName, k)) = Putanja(TekstIzraza(o.OSFileName, k))
        Next
        Dim postojeci = FajlBaze(ime)
        Dim cilj = If(r.Options.OfType(Of MoveRestoreOption)().Any() OrElse postojeci Is Nothing, putanje(CStr(fajlovi(0)(0))), postojeci)
        Using b = Otvori(izvor), u = Otvori(cilj)
            b.BackupDatabase(u)
            Using c = u.CreateCommand()
                c.CommandText = "UPDATE __fajlovi SET PhysicalName = $p WHERE LogicalName = $l"
                For Each par In putanje
                    c.Parameters.Clear()
                    c.Parameters.AddWithValue("$p", par.Value)
                    c.Parameters.AddWithValue("$l", par.Key)
                    c.ExecuteNonQuery()
                Next
            End Using
        End Using
        For Each f In fajlovi.Where(Function(x) CStr(x(2)) = "L")
            If Not File.Exists(putanje(CStr(f(0)))) Then File.WriteAllBytes(putanje(CStr(f(0))), {})
        Next
        Registruj(ime, cilj)
    End Sub

    ''' <summary>System procedures the administration calls: dump devices and sp_attach_db.</summary>
    Private Function AdminProcedura(ime As String, argumenti As List(Of Argument), k As Kontekst) As Boolean
        Dim arg = Function(i As Integer, naziv As String) As String
                      Dim a = argumenti.FirstOrDefault(Function(x) String.Equals(x.Ime, naziv, StringComparison.OrdinalIgnoreCase))
                      If a Is Nothing AndAlso i < argumenti.Count AndAlso String.IsNullOrEmpty(argumenti(i).Ime) Then a = argumenti(i)
                      Return If(a Is Nothing OrElse a.Vrednost Is DBNull.Value, Nothing, Convert.ToString(a.Vrednost, CultureInfo.InvariantCulture))
                  End Function
        Select Case ime.ToLowerInvariant()
            Case "sp_addumpdevice"
                Using m = OtvoriMaster()
                    ' The @devtype argument is never read. An existing logical name is replaced
                    ' rather than rejected, unlike SQL Server, which refuses to add a device name
                    ' that already exists.
                    Izvrsi(m, "INSERT OR REPLACE INTO uredjaji VALUES ($1, $2)", arg(1, "@logicalname"), Putanja(arg(2, "@physicalname")))
                End Using
            Case "sp_dropdevice"
                Using m = OtvoriMaster()
                    Dim r = Upit(m, "SELECT fajl FROM uredjaji WHERE ime = $1", arg(0, "@logicalname"))
                    If r.Count = 0 Then Throw New GreskaSrv(15012, "The device '" & arg(0, "@logicalname") & "' does not exist.")
                    Izvrsi(m, "DELETE FROM uredjaji WHERE ime = $1", arg(0, "@logicalname"))
                    If String.Equals(arg(1, "@delfile"), "delfile", StringComparison.OrdinalIgnoreCase) AndAlso File.Exists(CStr(r(0)(0))) Then File.Delete(CStr(r(0)(0)))
                End Using
            Case "sp_attach_db"
                Dim baza = arg(0, "@dbname")
                Dim fajl = Putanja(arg(1, "@filename1"))
                If Not File.Exists(fajl) Then Throw New GreskaSrv(5120, "Unable to open the physical file """ & fajl & """. Operating system error 2: ""2(The system cannot find the file specified.)"".")
                If FajlBaze(baza) IsNot Nothing Then Throw New GreskaSrv(1801, "Database '" & baza & "' already exists. Choose a different database name.")
                Using b = Otvori(fajl)
                    Izvrsi(b, "UPDATE __fajlovi SET PhysicalName = $1 WHERE fileid = 1", fajl)
                    Dim log = arg(2, "@filename2")
                    If log IsNot Nothing Then Izvrsi(b, "UPDATE __fajlovi SET PhysicalName = $1 WHERE fileid = 2", Putanja(log))
                End Using
                Registruj(baza, fajl)
            Case Else
                Return False
        End Select
        Return True
    End Function
End Class
