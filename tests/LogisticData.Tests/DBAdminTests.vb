Imports System.IO

<Collection("Baza")>
Public Class DBAdminTests
    Inherits BazaTest

    Private ReadOnly Podaci As New clsDBAdminData

    Public Sub New(ByVal baza As StandIn)
        MyBase.New(baza)
    End Sub

    Private Function Fajl(ByVal naziv As String) As String
        Return Path.Combine(Baza.Folder, naziv)
    End Function

    Private Function Postoji(ByVal naziv As String) As Boolean
        ' Exactly one row under the name counts as existing.
        Return CInt(Baza.Izvrsi(Baza.ConnStringMaster, "SELECT COUNT(*) FROM sysdatabases WHERE name = '" & naziv & "'")) = 1
    End Function

    <Fact>
    Public Sub KreirajBazuPodataka_BazaPostoji()
        Podaci.KreirajBazuPodataka("Nova", Fajl("Nova.mdf"), Fajl("Nova_log.ldf"))
        Assert.True(Postoji("Nova"))
    End Sub

    <Fact>
    Public Sub UcitajLokacijuBaze_DatotekePodatakaILoga()
        Dim tabela = Podaci.UcitajLokacijuBaze()
        ' The two rows are the data file and the log file, and row 1's filename must not be empty.
        Assert.Equal(2, tabela.Rows.Count)
        Assert.False(String.IsNullOrEmpty(tabela.Rows(1)("filename").ToString()))
    End Sub

    <Fact>
    Public Sub GetSQLVersion_BrojVerzije()
        ' The version comes back as a Decimal between 9 and 99.99.
        Assert.InRange(Podaci.GetSQLVersion(), 9D, 99.99D)
    End Sub

    <Fact>
    Public Sub BackUpBazePodataka_PraviDatoteku()
        Podaci.BackUpBazePodataka("Logistika", Fajl("stari.bak"))
        Assert.True(File.Exists(Fajl("stari.bak")))
    End Sub

    <Fact>
    Public Sub BackUpBazePodataka2008_PraviDatoteku()
        Podaci.BackUpBazePodataka2008("Logistika", Fajl("novi.bak"))
        Assert.True(File.Exists(Fajl("novi.bak")))
    End Sub

    <Fact>
    Public Sub VratiDatumPoslednjiBackup_PetGodinaUnazadPaDatumBekapa()
        ' For a database with no backup, the last backup date comes back five years before the
        ' current year.
        GeneralFunctions.NazivBaze = "NikadBekapovana"
        Assert.Equal(DateTime.Now.Year - 5, New clsOdrzavanjeData().VratiDatumPoslednjiBackup().Year)
        GeneralFunctions.NazivBaze = "Logistika"
        Podaci.BackUpBazePodataka2008("Logistika", Fajl("datum.bak"))
        ' Right after a backup, the date must fall within a day either way of now.
        Assert.InRange(New clsOdrzavanjeData().VratiDatumPoslednjiBackup(), DateTime.Now.AddDays(-1), DateTime.Now.AddDays(1))
    End Sub

    <Fact>
    Public Sub RestoreBazePodataka_VracaSadrzajBekapa()
        ' ConnString points at the database being backed up, as a caller's would.
        Podaci.KreirajBazuPodataka("Arhiva", Fajl("Arhiva.mdf"), Fajl("Arhiva_log.ldf"))
        Dim arhiva = Baza.ConnString.Replace("Logistika", "Arhiva")
        GeneralFunctions.ConnString = arhiva
        Baza.Izvrsi(arhiva, "CREATE TABLE Stavka (Naziv nvarchar(20))")
        Baza.Izvrsi(arhiva, "INSERT INTO Stavka (Naziv) VALUES (N'pre')")
        Podaci.BackUpBazePodataka2008("Arhiva", Fajl("Arhiva.bak"))
        Baza.Izvrsi(arhiva, "UPDATE Stavka SET Naziv = N'posle'")
        ' The restore overwrites Arhiva, so the update to "posle" is undone and "pre" comes back.
        Podaci.RestoreBazePodataka("Arhiva", Fajl("Arhiva.bak"), Fajl("Arhiva2.mdf"), Fajl("Arhiva2_log.ldf"))
        Assert.Equal("pre", Baza.Izvrsi(arhiva, "SELECT Naziv FROM Stavka"))
        ' Restoring to the new name Kopija, with its own files, makes a second database holding
        ' the same row.
        Podaci.RestoreBazePodataka("Kopija", Fajl("Arhiva.bak"), Fajl("Kopija.mdf"), Fajl("Kopija_log.ldf"))
        Assert.Equal("pre", Baza.Izvrsi(arhiva.Replace("Arhiva", "Kopija"), "SELECT Naziv FROM Stavka"))
    End Sub

    ' Bekap baze koja nije ona iz ConnString ne zavisi od baze iz ConnString (ovde je jos nema).
    <Fact>
    Public Sub BackUp_DrugaBazaNegoConnString()
        Podaci.KreirajBazuPodataka("Druga", Fajl("Druga.mdf"), Fajl("Druga_log.ldf"))
        GeneralFunctions.ConnString = Baza.ConnString.Replace("Logistika", "JosNeKreirana")
        Podaci.BackUpBazePodataka("Druga", Fajl("Druga1.bak"))
        Podaci.BackUpBazePodataka2008("Druga", Fajl("Druga2.bak"))
        Assert.True(File.Exists(Fajl("Druga1.bak")) AndAlso File.Exists(Fajl("Druga2.bak")))
    End Sub

    <Fact>
    Public Sub AttachBazePodataka_BazaPostoji()
        Podaci.KreirajBazuPodataka("Izvor", Fajl("Izvor.mdf"), Fajl("Izvor_log.ldf"))
        File.Copy(Fajl("Izvor.mdf"), Fajl("Prikacena.mdf"))
        ' The log is copied only if a separate log file was created.
        If File.Exists(Fajl("Izvor_log.ldf")) Then File.Copy(Fajl("Izvor_log.ldf"), Fajl("Prikacena_log.ldf"))
        ' The copied files are attached under the new name Prikacena.
        Podaci.AttachBazePodataka("Prikacena", Fajl("Prikacena.mdf"), Fajl("Prikacena_log.ldf"))
        Assert.True(Postoji("Prikacena"))
    End Sub
End Class
