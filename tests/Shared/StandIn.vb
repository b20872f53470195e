Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Test fixture: starts the SQL Server stand-in (stubs/SqlServer) on a free port of 127.0.0.1 with
''' a temporary data folder, creates the database Logistika and applies the schema in
''' LogisticData/sql (files in name order, each cut at '|' as the updater cuts its scripts).
''' </summary>
Public Class StandIn
    Implements IDisposable

    Public ReadOnly Port As Integer
    Public ReadOnly Folder As String
    Public ReadOnly Koren As String
    Public ReadOnly ConnStringMaster As String
    Public ReadOnly ConnString As String
    Private ReadOnly _proces As Process

    Public Sub New()
        Koren = AppDomain.CurrentDomain.BaseDirectory
        ' Walks up from the test binaries' folder, one parent per pass, until it reaches the
        ' folder holding Logistic.sln, so every later path is resolved from that root.
        Do Until File.Exists(Path.Combine(Koren, "Logistic.sln"))
            Koren = Path.GetDirectoryName(Koren.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Folder = Path.Combine(Path.GetTempPath(), "standin-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)

        Dim slusalac As New TcpListener(IPAddress.Loopback, 0)
        slusalac.Start()
        Port = CType(slusalac.LocalEndpoint, IPEndPoint).Port
        slusalac.Stop()

        Dim dll As String = Path.Combine(Koren, "stubs", "SqlServer", "bin", "Debug", "net10.0", "SqlServer.dll")
        Dim psi As New ProcessStartInfo("dotnet", """" & dll & """ " & Port & " """ & Folder & """")
        psi.UseShellExecute = False
        _proces = Process.Start(psi)

        Dim rok As DateTime = DateTime.Now.AddSeconds(30)
        Do
            Try
                Using k As New TcpClient()
                    k.Connect(IPAddress.Loopback, Port)
                End Using
                Exit Do
            Catch ex As SocketException
                If DateTime.Now > rok OrElse _proces.HasExited Then Throw New Exception("The SQL Server stand-in did not start.", ex)
                Threading.Thread.Sleep(100)
            End Try
        Loop

        ' Pooling is off, so each Izvrsi call opens and closes its own physical connection.
        ConnStringMaster = "Data Source=127.0.0.1," & Port & ";Initial Catalog=master;User ID=sa;Password=sa;Pooling=false"
        ConnString = "Data Source=127.0.0.1," & Port & ";Initial Catalog=Logistika;User ID=sa;Password=sa;Pooling=false"

        Izvrsi(ConnStringMaster, "CREATE DATABASE Logistika")
        Dim fajlovi() As String = Directory.GetFiles(Path.Combine(Koren, "LogisticData", "sql"), "*.sql")
        ' The ordinal sort fixes the order the files run in character by character, regardless of
        ' culture, so "10.sql" runs before "2.sql".
        Array.Sort(fajlovi, StringComparer.Ordinal)
        For Each fajl As String In fajlovi
            ' Each '|'-separated piece runs as its own batch, and blank pieces, such as the one
            ' after a trailing '|', are skipped.
            For Each deo As String In File.ReadAllText(fajl).Split("|"c)
                If deo.Trim() <> "" Then Izvrsi(ConnString, deo)
            Next
        Next
    End Sub

    ''' <summary>Runs one batch on the given connection string and hands back the first value, if any.</summary>
    Public Function Izvrsi(ByVal konekcija As String, ByVal sql As String) As Object
        Using conn As New SqlConnection(konekcija)
            conn.Open()
            Using cmd As New SqlCommand(sql, conn)
                ' ExecuteScalar returns the first column of the first row, or Nothing when the
                ' batch yields no rows.
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' Errors are swallowed here so that a failed kill never stops the temporary folder
            ' from being deleted.
            If Not _proces.HasExited Then _proces.Kill()
            _proces.WaitForExit(5000)
        Catch
        End Try
        Try
            Directory.Delete(Folder, True)
        Catch
        End Try
    End Sub

End Class
