' Stands in for SQL Server (see README): the T-SQL engine. Each database is one SQLite file in the data
' folder; the file master.db lists them. Batches run on the session's own connection.
Option Strict On
Imports System.IO
Imports Microsoft.Data.Sqlite

Public Class Motor
    Implements IMotor

    Private ReadOnly _folder As String
    Private ReadOnly _brava As New Object

    ''' <summary>What a session keeps: its connection to the current database and its transaction.</summary>
    Friend Class StanjeSesije
        Public Konekcija As SqliteConnection
        Public Transakcija As SqliteTransaction
        Public Baza As String
    End Class

    Public Sub New(dataFolder As String)
        _folder = Path.GetFullPath(dataFolder)
        Directory.CreateDirectory(_folder)
        Using k = OtvoriMaster()
            Izvrsi(k, "CREATE TABLE IF NOT EXISTS baze (ime TEXT PRIMARY KEY COLLATE NOCASE, fajl TEXT NOT NULL)")
        End Using
    End Sub

    Private Function OtvoriMaster() As SqliteConnection
        Dim k As New SqliteConnection("Data Source=" & Path.Combine(_folder, "master.db"))
        k.Open()
        Return k
    End Function

    Private Shared Sub Izvrsi(k As SqliteConnection, sql As String)
        Using c = k.CreateCommand()
            c.CommandText = sql
            c.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>The file of a database, or Nothing when master does not list it.</summary>
    Friend Function FajlBaze(ime As String) As String
        Using k = OtvoriMaster(), c = k.CreateCommand()
            c.CommandText = "SELECT fajl FROM baze WHERE ime = $i"
            c.Parameters.AddWithValue("$i", ime)
            Return TryCast(c.ExecuteScalar(), String)
        End Using
    End Function

    Private Shared Function Stanje(s As Sesija) As StanjeSesije
        If s.Stanje Is Nothing Then s.Stanje = New StanjeSesije
        Return DirectCast(s.Stanje, StanjeSesije)
    End Function

    ''' <summary>Makes a database current for the session (master has no file of its own here).</summary>
    Friend Function Promeni(s As Sesija, baza As String, izlaz As List(Of Izlaz)) As Boolean
        Dim st = Stanje(s)
        Dim fajl As String = Nothing
        If Not String.Equals(baza, "master", StringComparison.OrdinalIgnoreCase) Then
            fajl = FajlBaze(baza)
            If fajl Is Nothing Then
                izlaz.Add(New IzlazGreska With {.Broj = 911, .Poruka = "Database '" & baza & "' does not exist. Make sure that the name is entered correctly."})
                Return False
            End If
        End If
        If st.Konekcija IsNot Nothing Then st.Konekcija.Dispose()
        st.Konekcija = New SqliteConnection("Data Source=" & If(fajl, Path.Combine(_folder, "master.db")))
        st.Konekcija.Open()
        st.Baza = baza
        Dim stara = s.Baza
        s.Baza = baza
        izlaz.Add(New IzlazBaza With {.Stara = stara, .Nova = baza})
        Return True
    End Function

    Public Function Prijava(sesija As Sesija, baza As String) As List(Of Izlaz) Implements IMotor.Prijava
        Dim izlaz As New List(Of Izlaz)
        If String.IsNullOrEmpty(baza) Then baza = "master"
        If Not Promeni(sesija, baza, izlaz) Then
            izlaz.Clear()
            izlaz.Add(New IzlazGreska With {.Broj = 4060, .Ozbiljnost = 11, .Poruka = "Cannot open database """ & baza & """ requested by the login. The login failed."})
        End If
        Return izlaz
    End Function

    Public Function IzvrsiBatch(sesija As Sesija, sql As String) As List(Of Izlaz) Implements IMotor.IzvrsiBatch
        Dim izlaz As New List(Of Izlaz)
        Dim st = Stanje(sesija)
        Try
            Dim m = Text.RegularExpressions.Regex.Match(sql, "^\s*CREATE\s+DATABASE\s+\[?(\w+)\]?\s*$", Text.RegularExpressions.RegexOptions.IgnoreCase)
            If m.Success Then
                Using k = OtvoriMaster(), c = k.CreateCommand()
                    c.CommandText = "INSERT INTO baze VALUES ($i, $f)"
                    c.Parameters.AddWithValue("$i", m.Groups(1).Value)
                    c.Parameters.AddWithValue("$f", Path.Combine(_folder, m.Groups(1).Value & ".db"))
                    c.ExecuteNonQuery()
                End Using
                Return izlaz
            End If
            Using c = st.Konekcija.CreateCommand()
                c.CommandText = sql
                c.Transaction = st.Transakcija
                Using r = c.ExecuteReader()
                    Do
                        If r.FieldCount > 0 Then
                            Dim skup As New IzlazSkup
                            For i = 0 To r.FieldCount - 1
                                skup.Kolone.Add(New Kolona With {.Ime = r.GetName(i), .Tip = "nvarchar", .Duzina = 4000})
                            Next
                            While r.Read()
                                Dim red(r.FieldCount - 1) As Object
                                r.GetValues(red)
                                skup.Redovi.Add(red)
                            End While
                            izlaz.Add(skup)
                        End If
                        izlaz.Add(New IzlazBrojRedova With {.Broj = r.RecordsAffected})
                    Loop While r.NextResult()
                End Using
            End Using
        Catch ex As SqliteException
            izlaz.Add(New IzlazGreska With {.Broj = 102, .Poruka = ex.Message})
        End Try
        Return izlaz
    End Function

    Public Function IzvrsiRpc(sesija As Sesija, procedura As String, parametri As List(Of Parametar)) As List(Of Izlaz) Implements IMotor.IzvrsiRpc
        Return New List(Of Izlaz) From {New IzlazGreska With {.Broj = 2812, .Poruka = "Could not find stored procedure '" & procedura & "'."}}
    End Function

    Public Function ZapocniTransakciju(sesija As Sesija) As List(Of Izlaz) Implements IMotor.ZapocniTransakciju
        Dim st = Stanje(sesija)
        st.Transakcija = st.Konekcija.BeginTransaction()
        Return New List(Of Izlaz)
    End Function

    Public Function PotvrdiTransakciju(sesija As Sesija) As List(Of Izlaz) Implements IMotor.PotvrdiTransakciju
        Dim st = Stanje(sesija)
        If st.Transakcija IsNot Nothing Then st.Transakcija.Commit() : st.Transakcija = Nothing
        Return New List(Of Izlaz)
    End Function

    Public Function PonistiTransakciju(sesija As Sesija) As List(Of Izlaz) Implements IMotor.PonistiTransakciju
        Dim st = Stanje(sesija)
        If st.Transakcija IsNot Nothing Then st.Transakcija.Rollback() : st.Transakcija = Nothing
        Return New List(Of Izlaz)
    End Function

    Public Sub Zatvori(sesija As Sesija) Implements IMotor.Zatvori
        Dim st = Stanje(sesija)
        If st.Transakcija IsNot Nothing Then st.Transakcija.Rollback()
        If st.Konekcija IsNot Nothing Then st.Konekcija.Dispose()
        sesija.Stanje = Nothing
    End Sub
End Class
