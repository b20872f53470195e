' Stands in for SQL Server (part of the SQL Server stand-in): one answer of the server, as TDS tokens
' (prelogin, LOGINACK, ENVCHANGE, COLMETADATA/ROW, RETURNSTATUS/RETURNVALUE, ERROR, DONE*), sent in
' packets of the negotiated size.
Option Strict On
Imports System.Globalization
Imports System.IO
Imports System.Text

Friend Class TdsOdgovor
    Private ReadOnly _m As New MemoryStream()
    Private Shared ReadOnly Kolacija As Byte() = {&H9, &H4, &HD0, &H0, &H34}   ' SQL_Latin1_General_CP1_CI_AS

    Public Sub PreLogin()
        ' VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS (off)
        Dim opcije As Integer()() = {New Integer() {0, 6}, New Integer() {1, 1}, New Integer() {2, 1}, New Integer() {3, 4}, New Integer() {4, 1}}
        Dim mesto As Integer = opcije.Length * 5 + 1
        For Each o As Integer() In opcije
            B(o(0)) : B(mesto >> 8) : B(mesto) : B(0) : B(o(1))
            mesto += o(1)
        Next
        B(&HFF)
        Bajtovi(New Byte() {15, 0, 7, &HD0, 0, 0, 2, 0, 0, 0, 0, 0, 0})
    End Sub

    Public Sub Prijava(baza As String, velicinaPaketa As Integer)
        ' SQL Server's login answer also carries a language ENVCHANGE and INFO messages for the
        ' database and language change; this stub sends none of them, only the database,
        ' collation, LOGINACK and packet-size tokens.
        NovaBaza(baza, "")
        Dim p As Long = Pocni(&HE3)
        B(7) : B(5) : Bajtovi(Kolacija) : B(0)
        Zavrsi(p)
        p = Pocni(&HAD)
        B(1) : Bajtovi(New Byte() {&H74, 0, 0, 4}) : BVar("Microsoft SQL Server") : Bajtovi(New Byte() {15, 0, 7, &HD0})
        Zavrsi(p)
        p = Pocni(&HE3)
        B(4) : BVar(velicinaPaketa.ToString()) : BVar(velicinaPaketa.ToString())
        Zavrsi(p)
        Done(&HFD, 0, 0, 0)
    End Sub

    Private Sub NovaBaza(nova As String, stara As String)
        Dim p As Long = Pocni(&HE3)
        B(1) : BVar(nova) : BVar(stara)
        Zavrsi(p)
    End Sub

    ''' <summary>ENVCHANGE 8 (begin), 9 (commit) or 10 (rollback) with the old and new transaction descriptors.</summary>
    Public Sub Transakcija(tip As Integer, nova As Long, stara As Long)
        Dim p As Long = Pocni(&HE3)
        B(tip)
        For Each d As Long In {nova, stara}
            If d = 0 Then
                B(0)
            Else
                B(8) : Bajtovi(BitConverter.GetBytes(d))
            End If
        Next
        Zavrsi(p)
    End Sub

    Public Sub Greska(g As IzlazGreska)
        Dim p As Long = Pocni(&HAA)
        I32(g.Broj) : B(g.Stanje) : B(g.Ozbiljnost) : U16(g.Poruka.Length) : Bajtovi(Encoding.Unicode.GetBytes(g.Poruka))
        ' The server name in each ERROR token is the fixed text "SqlServer" here, where SQL Server
        ' sends its own instance name.
        BVar("SqlServer") : BVar(If(g.Procedura, "")) : I32(g.Linija)
        Zavrsi(p)
    End Sub

    ''' <summary>DONE (FD), DONEPROC (FE) or DONEINPROC (FF): status (1 more, 2 error, 16 count, 32 attention), command, rows.</summary>
    Public Sub Done(token As Integer, status As Integer, komanda As Integer, broj As Long)
        B(token) : U16(status) : U16(komanda) : Bajtovi(BitConverter.GetBytes(broj))
    End Sub

    ''' <summary>
    ''' What a batch (parametri Nothing: DONE after each statement) or an RPC request (DONEINPROC after each
    ''' statement, then RETURNSTATUS, RETURNVALUEs and DONEPROC) produced. Only the last DONE lacks DONE_MORE.
    ''' </summary>
    Public Sub Izlazi(izlazi As List(Of Izlaz), parametri As List(Of Parametar))
        Dim rpc As Boolean = parametri IsNot Nothing
        Dim naCekanju As Boolean = False, posleSkupa As Boolean = False, imaGresku As Boolean = False
        Dim status As Integer = 0, komanda As Integer = 0, broj As Long = 0
        Dim izlazni As IzlazParametri = Nothing
        For Each izl As Izlaz In izlazi
            ' A count right after a result set ends that same SELECT.
            If TypeOf izl Is IzlazBrojRedova AndAlso posleSkupa Then posleSkupa = False : Continue For
            posleSkupa = False
            If TypeOf izl Is IzlazParametri Then izlazni = DirectCast(izl, IzlazParametri) : Continue For
            If naCekanju Then Done(If(rpc, &HFF, &HFD), status Or 1, komanda, broj) : naCekanju = False
            If TypeOf izl Is IzlazSkup Then
                Dim s As IzlazSkup = DirectCast(izl, IzlazSkup)
                Skup(s)
                naCekanju = True : posleSkupa = True : status = &H10 : komanda = &HC1 : broj = s.Redovi.Count
            ElseIf TypeOf izl Is IzlazBrojRedova Then
                Dim n As Integer = DirectCast(izl, IzlazBrojRedova).Broj
                naCekanju = True : status = If(n >= 0, &H10, 0) : komanda = 0 : broj = Math.Max(n, 0)
            ElseIf TypeOf izl Is IzlazGreska Then
                Greska(DirectCast(izl, IzlazGreska))
                naCekanju = True : imaGresku = True : status = 2 : komanda = 0 : broj = 0
            ElseIf TypeOf izl Is IzlazBaza Then
                NovaBaza(DirectCast(izl, IzlazBaza).Nova, If(DirectCast(izl, IzlazBaza).Stara, ""))
            End If
        Next
        If rpc Then
            If naCekanju Then Done(&HFF, status Or 1, komanda, broj)
            B(&H79) : I32(If(izlazni Is Nothing, 0, izlazni.PovratnaVrednost))
            If izlazni IsNot Nothing Then Povratne(izlazni.Parametri, parametri)
            Done(&HFE, If(imaGresku, 2, 0), 0, 0)
        ElseIf naCekanju Then
            Done(&HFD, status, komanda, broj)
        Else
            Done(&HFD, If(imaGresku, 2, 0), 0, 0)
        End If
    End Sub

    ''' <summary>RETURNVALUE per output parameter, named and numbered as the request sent it.</summary>
    Private Sub Povratne(izlazni As List(Of Parametar), parametri As List(Of Parametar))
        For Each op As Parametar In izlazni
            Dim k As Integer = parametri.FindIndex(Function(x) String.Equals(x.Ime.TrimStart("@"c), op.Ime.TrimStart("@"c), StringComparison.OrdinalIgnoreCase))
            Dim zahtev As Parametar = If(k >= 0, parametri(k), op)
            Dim o As Parametar = If(op.Tip Is Nothing, zahtev, op)
            Dim tip As String = o.Tip, duzina As Integer = o.Duzina
            If tip = "ntext" OrElse tip = "text" OrElse tip = "image" Then
                tip = If(tip = "ntext", "nvarchar", If(tip = "text", "varchar", "varbinary")) : duzina = -1
            End If
            B(&HAC) : U16(Math.Max(k, 0)) : BVar(If(zahtev.Ime.StartsWith("@"), zahtev.Ime, "@" & zahtev.Ime)) : B(1)
            I32(If(tip = "timestamp", 80, 0)) : U16(1)
            TipInfo(tip, duzina, o.Preciznost, o.Skala)
            Vrednost(tip, duzina, o.Skala, op.Vrednost)
        Next
    End Sub

    Private Sub Skup(s As IzlazSkup)
        B(&H81) : U16(s.Kolone.Count)
        For Each k As Kolona In s.Kolone
            I32(If(k.Tip = "timestamp", 80, 0)) : U16(If(k.DozvoljenNull, 9, 8))
            TipInfo(k.Tip, k.Duzina, k.Preciznost, k.Skala)
            If k.Tip = "ntext" OrElse k.Tip = "text" OrElse k.Tip = "image" Then B(0)
            BVar(k.Ime)
        Next
        For Each red As Object() In s.Redovi
            B(&HD1)
            For c As Integer = 0 To s.Kolone.Count - 1
                Vrednost(s.Kolone(c).Tip, s.Kolone(c).Duzina, s.Kolone(c).Skala, red(c))
            Next
        Next
    End Sub

    ''' <summary>Strings and varbinary of unknown length (0), -1 or beyond 8000 bytes go as (n)varchar(max) / varbinary(max).</summary>
    Private Shared Function Maks(tip As String, duzina As Integer) As Boolean
        Return duzina <= 0 OrElse duzina > If(tip = "nvarchar" OrElse tip = "nchar", 4000, 8000)
    End Function

    Private Sub TipInfo(tip As String, duzina As Integer, preciznost As Byte, skala As Byte)
        Select Case tip
            Case "int" : B(&H26) : B(4)
            Case "bigint" : B(&H26) : B(8)
            Case "smallint" : B(&H26) : B(2)
            Case "tinyint" : B(&H26) : B(1)
            Case "bit" : B(&H68) : B(1)
            ' Decimals always go with a 17-byte length here, whatever the precision, where SQL
            ' Server uses the shortest length the precision needs (5, 9, 13 or 17 bytes).
            Case "decimal", "numeric" : B(&H6A) : B(17) : B(If(preciznost = 0, 18, preciznost)) : B(skala)
            Case "money" : B(&H6E) : B(8)
            Case "float" : B(&H6D) : B(8)
            Case "real" : B(&H6D) : B(4)
            Case "datetime" : B(&H6F) : B(8)
            ' char is sent as the variable-length type, nchar falls to the nvarchar branch below,
            ' and binary is sent as varbinary, where SQL Server describes these columns with its
            ' fixed-length types (BIGCHAR, NCHAR, BIGBINARY).
            Case "varchar", "char" : B(&HA7) : U16(If(Maks(tip, duzina), &HFFFF, duzina)) : Bajtovi(Kolacija)
            Case "ntext" : B(&H63) : I32(&H7FFFFFFE) : Bajtovi(Kolacija)
            Case "text" : B(&H23) : I32(&H7FFFFFFF) : Bajtovi(Kolacija)
            Case "image" : B(&H22) : I32(&H7FFFFFFF)
            Case "timestamp" : B(&HAD) : U16(8)
            Case "varbinary", "binary" : B(&HA5) : U16(If(Maks(tip, duzina), &HFFFF, duzina))
            Case Else : B(&HE7) : U16(If(Maks("nvarchar", duzina), &HFFFF, duzina * 2)) : Bajtovi(Kolacija)
        End Select
    End Sub

    Private Sub Vrednost(tip As String, duzina As Integer, skala As Byte, v As Object)
        Dim inv As CultureInfo = CultureInfo.InvariantCulture
        Dim nul As Boolean = v Is Nothing OrElse TypeOf v Is DBNull
        Select Case tip
            Case "int", "bigint", "smallint", "tinyint", "bit", "decimal", "numeric", "money", "float", "real", "datetime", "ntext", "text", "image"
                If nul Then B(0) : Return
        End Select
        Select Case tip
            Case "int" : B(4) : I32(Convert.ToInt32(v, inv))
            Case "bigint" : B(8) : Bajtovi(BitConverter.GetBytes(Convert.ToInt64(v, inv)))
            Case "smallint" : B(2) : U16(Convert.ToInt16(v, inv))
            Case "tinyint" : B(1) : B(Convert.ToByte(v, inv))
            Case "bit" : B(1) : B(If(Convert.ToBoolean(v, inv), 1, 0))
            Case "decimal", "numeric"
                Dim d As Decimal = Convert.ToDecimal(v, inv)
                Dim n As Decimal = Math.Abs(Decimal.Round(d, skala))
                For s As Integer = 1 To skala
                    n *= 10D
                Next
                Dim bitovi As Integer() = Decimal.GetBits(Decimal.Truncate(n))
                B(17) : B(If(d < 0, 0, 1)) : I32(bitovi(0)) : I32(bitovi(1)) : I32(bitovi(2)) : I32(0)
            Case "money"
                Dim m As Long = CLng(Decimal.Round(Convert.ToDecimal(v, inv) * 10000D))
                B(8) : I32(CInt(m >> 32)) : Bajtovi(BitConverter.GetBytes(CUInt(m And &HFFFFFFFFL)))
            Case "float" : B(8) : Bajtovi(BitConverter.GetBytes(Convert.ToDouble(v, inv)))
            Case "real" : B(4) : Bajtovi(BitConverter.GetBytes(Convert.ToSingle(v, inv)))
            Case "datetime"
                Dim t As DateTime = Convert.ToDateTime(v, inv)
                Dim dani As Integer = CInt((t.Date - New DateTime(1900, 1, 1)).TotalDays)
                Dim tik As Long = CLng(Math.Round(t.TimeOfDay.Ticks * 300.0 / 10000000.0))
                If tik >= 25920000 Then dani += 1 : tik = 0
                B(8) : I32(dani) : I32(CInt(tik))
            Case "ntext", "text", "image"
                Dim podaci As Byte() = Bajtovi(tip, v)
                B(16) : Bajtovi(New Byte(15) {}) : Bajtovi(New Byte(7) {}) : I32(podaci.Length) : Bajtovi(podaci)
            Case Else
                Dim podaci As Byte() = If(nul, Nothing, Bajtovi(tip, v))
                If tip <> "timestamp" AndAlso Maks(If(tip = "varchar" OrElse tip = "char" OrElse tip = "varbinary" OrElse tip = "binary", tip, "nvarchar"), duzina) Then
                    If nul Then
                        Bajtovi(BitConverter.GetBytes(ULong.MaxValue))
                    Else
                        Bajtovi(BitConverter.GetBytes(CLng(podaci.Length)))
                        If podaci.Length > 0 Then I32(podaci.Length) : Bajtovi(podaci)
                        I32(0)
                    End If
                ElseIf nul Then
                    U16(&HFFFF)
                Else
                    U16(podaci.Length) : Bajtovi(podaci)
                End If
        End Select
    End Sub

    ''' <summary>The bytes of a string or binary value as its type sends them (a timestamp given as a number: big-endian).</summary>
    Private Shared Function Bajtovi(tip As String, v As Object) As Byte()
        If TypeOf v Is Byte() Then Return DirectCast(v, Byte())
        If tip = "timestamp" Then Return BitConverter.GetBytes(Convert.ToInt64(v, CultureInfo.InvariantCulture)).Reverse().ToArray()
        Dim s As String = Convert.ToString(v, CultureInfo.InvariantCulture)
        If tip = "varchar" OrElse tip = "char" OrElse tip = "text" Then Return TdsParametar.Ansi.GetBytes(s)
        Return Encoding.Unicode.GetBytes(s)
    End Function

    Private Sub B(x As Integer)
        _m.WriteByte(CByte(x And &HFF))
    End Sub

    Private Sub U16(x As Integer)
        B(x) : B(x >> 8)
    End Sub

    Private Sub I32(x As Integer)
        Bajtovi(BitConverter.GetBytes(x))
    End Sub

    Private Sub Bajtovi(podaci As Byte())
        _m.Write(podaci, 0, podaci.Length)
    End Sub

    Private Sub BVar(s As String)
        B(s.Length) : Bajtovi(Encoding.Unicode.GetBytes(s))
    End Sub

    ''' <summary>A token with a two-byte length: its code and a place for the length, filled by Zavrsi.</summary>
    Private Function Pocni(token As Integer) As Long
        B(token)
        U16(0)
        Return _m.Position - 2
    End Function

    Private Sub Zavrsi(mesto As Long)
        Dim duzina As Long = _m.Position - mesto - 2
        Dim bafer As Byte() = _m.GetBuffer()
        bafer(CInt(mesto)) = CByte(duzina And &HFF)
        bafer(CInt(mesto) + 1) = CByte(duzina >> 8)
    End Sub

    ''' <summary>Sends the answer as tabular-result packets (type 4) of at most the negotiated size.</summary>
    Public Sub Posalji(tok As Stream, velicinaPaketa As Integer)
        Dim sve As Byte() = _m.ToArray()
        Dim mesto As Integer = 0, broj As Integer = 1
        Do
            Dim n As Integer = Math.Min(velicinaPaketa - 8, sve.Length - mesto)
            Dim kraj As Boolean = mesto + n = sve.Length
            Dim paket(n + 7) As Byte
            ' Bytes 4 and 5 of the header, the session id, stay zero in this stub, where SQL
            ' Server writes the connection's SPID there.
            paket(0) = 4 : paket(1) = CByte(If(kraj, 1, 0)) : paket(2) = CByte((n + 8) >> 8) : paket(3) = CByte((n + 8) And &HFF)
            paket(6) = CByte(broj And &HFF)
            Array.Copy(sve, mesto, paket, 8, n)
            tok.Write(paket, 0, paket.Length)
            mesto += n : broj += 1
            If kraj Then Exit Do
        Loop
    End Sub
End Class
