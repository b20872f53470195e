' Stands in for SQL Server (part of the SQL Server stand-in): one client connection. Reads its TDS
' messages (prelogin, login, SQL batch, RPC, transaction manager, attention), hands each request to
' the engine and answers with what the engine produced (written by TdsOdgovor).
Option Strict On
Imports System.IO
Imports System.Net.Sockets
Imports System.Text

Friend Class TdsVeza
    Private ReadOnly _klijent As TcpClient
    Private ReadOnly _tok As NetworkStream
    Private ReadOnly _motor As IMotor
    Private ReadOnly _sesija As New Sesija()
    Private _velicinaPaketa As Integer = 4096
    Private _prijavljen As Boolean
    Private _transakcija As Long

    Private Shared ReadOnly ProcId As String() = {"", "sp_cursor", "sp_cursoropen", "sp_cursorprepare", "sp_cursorexecute",
        "sp_cursorprepexec", "sp_cursorunprepare", "sp_cursorfetch", "sp_cursoroption", "sp_cursorclose", "sp_executesql",
        "sp_prepare", "sp_execute", "sp_prepexec", "sp_prepexecrpc", "sp_unprepare"}

    Public Sub New(klijent As TcpClient, motor As IMotor)
        _klijent = klijent
        _tok = klijent.GetStream()
        _motor = motor
    End Sub

    Public Sub Sluzi()
        Try
            Do
                Dim tip As Byte
                Dim p As Byte() = CitajPoruku(tip)
                If p Is Nothing Then Exit Do
                Dim odgovor As New TdsOdgovor()
                Select Case tip
                    Case &H12 : odgovor.PreLogin()
                    Case &H10 : Prijava(p, odgovor)
                    Case 1
                        Dim i As Integer = PreskociZaglavlja(p)
                        Dim sql As String = Encoding.Unicode.GetString(p, i, p.Length - i)
                        odgovor.Izlazi(Pozovi(Function() _motor.IzvrsiBatch(_sesija, sql)), Nothing)
                    Case 3 : Rpc(p, odgovor)
                    Case 14 : Transakcija(p, odgovor)
                    ' Attention only gets its acknowledging DONE here; SQL Server also cancels the
                    ' request in progress, and here none can be running, because each request is
                    ' answered before the next message is read.
                    Case 6 : odgovor.Done(&HFD, &H20, 0, 0)
                    ' Any other message type, bulk load (7) among them, closes the connection
                    ' here, where SQL Server handles bulk load.
                    Case Else : Exit Do
                End Select
                odgovor.Posalji(_tok, _velicinaPaketa)
            Loop
        Catch ex As IOException
        Catch ex As Exception
            Console.Error.WriteLine(ex.ToString())
        Finally
            Try
                If _prijavljen Then _motor.Zatvori(_sesija)
            Catch ex As Exception
                Console.Error.WriteLine(ex.ToString())
            End Try
            _klijent.Close()
        End Try
    End Sub

    ''' <summary>An engine call; an exception it lets out comes back to the client as an error.</summary>
    Private Shared Function Pozovi(poziv As Func(Of List(Of Izlaz))) As List(Of Izlaz)
        Try
            Return poziv()
        Catch ex As Exception
            Console.Error.WriteLine(ex.ToString())
            Return New List(Of Izlaz) From {New IzlazGreska With {.Broj = 50000, .Poruka = ex.Message}}
        End Try
    End Function

    ''' <summary>One message: the payloads of its packets up to the one marked end of message.</summary>
    Private Function CitajPoruku(ByRef tip As Byte) As Byte()
        Dim poruka As New MemoryStream()
        Dim zaglavlje(7) As Byte
        Do
            If Not Citaj(zaglavlje, 8) Then Return Nothing
            tip = zaglavlje(0)
            Dim duzina As Integer = (CInt(zaglavlje(2)) << 8) Or zaglavlje(3)
            Dim deo(duzina - 9) As Byte
            If Not Citaj(deo, duzina - 8) Then Return Nothing
            poruka.Write(deo, 0, deo.Length)
        Loop Until (zaglavlje(1) And 1) = 1
        Return poruka.ToArray()
    End Function

    Private Function Citaj(bafer As Byte(), n As Integer) As Boolean
        Dim procitano As Integer = 0
        Do While procitano < n
            Dim k As Integer = _tok.Read(bafer, procitano, n - procitano)
            If k <= 0 Then Return False
            procitano += k
        Loop
        Return True
    End Function

    ''' <summary>ALL_HEADERS (transaction descriptor, request count) come first; the session already knows its transaction.</summary>
    Private Shared Function PreskociZaglavlja(p As Byte()) As Integer
        Return BitConverter.ToInt32(p, 0)
    End Function

    Private Sub Prijava(p As Byte(), odgovor As TdsOdgovor)
        Dim velicina As Integer = BitConverter.ToInt32(p, 8)
        If velicina >= 512 AndAlso velicina <= 32767 Then _velicinaPaketa = velicina
        ' No password or other authentication is checked: only the user name is kept and the
        ' database goes to the engine, where SQL Server would authenticate the login.
        _sesija.Korisnik = Tekst(p, 40)
        Dim baza As String = Tekst(p, 68)
        If baza = "" Then baza = "master"
        Dim izlazi As List(Of Izlaz) = Pozovi(Function() _motor.Prijava(_sesija, baza))
        Dim greska As IzlazGreska = izlazi.OfType(Of IzlazGreska)().FirstOrDefault()
        If greska IsNot Nothing Then
            odgovor.Greska(greska)
            odgovor.Done(&HFD, 2, 0, 0)
            Return
        End If
        _prijavljen = True
        odgovor.Prijava(If(izlazi.OfType(Of IzlazBaza)().Select(Function(b) b.Nova).FirstOrDefault(), baza), _velicinaPaketa)
    End Sub

    ''' <summary>A LOGIN7 string: offset and length in characters at the given place of the fixed part.</summary>
    Private Shared Function Tekst(p As Byte(), mesto As Integer) As String
        Return Encoding.Unicode.GetString(p, BitConverter.ToUInt16(p, mesto), BitConverter.ToUInt16(p, mesto + 2) * 2)
    End Function

    Private Sub Rpc(p As Byte(), odgovor As TdsOdgovor)
        Dim i As Integer = PreskociZaglavlja(p)
        Dim duzina As Integer = BitConverter.ToUInt16(p, i)
        Dim procedura As String
        If duzina = &HFFFF Then
            procedura = ProcId(BitConverter.ToUInt16(p, i + 2))
            i += 4
        Else
            procedura = Encoding.Unicode.GetString(p, i + 2, duzina * 2)
            i += 2 + duzina * 2
        End If
        i += 2
        Dim parametri As New List(Of Parametar)
        Do While i < p.Length
            Dim par As Parametar = TdsParametar.Citaj(p, i)
            If par IsNot Nothing Then parametri.Add(par)
        Loop
        odgovor.Izlazi(Pozovi(Function() _motor.IzvrsiRpc(_sesija, procedura, parametri)), parametri)
    End Sub

    ''' <summary>Transaction manager: begin (5), commit (7), rollback (8); answered with ENVCHANGE 8/9/10.</summary>
    Private Sub Transakcija(p As Byte(), odgovor As TdsOdgovor)
        Dim i As Integer = PreskociZaglavlja(p)
        Dim zahtev As Integer = BitConverter.ToUInt16(p, i)
        Dim izlazi As List(Of Izlaz)
        Dim stara As Long = _transakcija
        Select Case zahtev
            Case 5
                izlazi = Pozovi(Function() _motor.ZapocniTransakciju(_sesija))
                If Not izlazi.OfType(Of IzlazGreska)().Any() Then
                    _transakcija += 1
                    odgovor.Transakcija(8, _transakcija, 0)
                End If
            Case 7
                izlazi = Pozovi(Function() _motor.PotvrdiTransakciju(_sesija))
                odgovor.Transakcija(9, 0, stara)
            Case 8
                izlazi = Pozovi(Function() _motor.PonistiTransakciju(_sesija))
                odgovor.Transakcija(10, 0, stara)
            ' Other requests, such as save transaction (9), get only a bare DONE here, where SQL
            ' Server carries them out.
            Case Else
                izlazi = New List(Of Izlaz)
        End Select
        odgovor.Izlazi(izlazi, Nothing)
    End Sub
End Class
