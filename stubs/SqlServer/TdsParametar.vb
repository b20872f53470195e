' Stands in for SQL Server (part of the SQL Server stand-in): reads one parameter of an RPC request
' (name, status, TYPE_INFO, value) into a Parametar with the SQL Server type name the engine expects.
Option Strict On
Imports System.Text

Friend Module TdsParametar
    ''' <summary>The code page of the collation the stand-in announces (SQL_Latin1_General_CP1_CI_AS).</summary>
    Friend ReadOnly Ansi As Encoding = NapraviAnsi()

    Private Function NapraviAnsi() As Encoding
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Return Encoding.GetEncoding(1252)
    End Function

    ''' <summary>Nothing for an input parameter sent as DEFAULT (a client value of Nothing): as if not supplied.</summary>
    Friend Function Citaj(p As Byte(), ByRef i As Integer) As Parametar
        Dim par As New Parametar()
        par.Ime = Encoding.Unicode.GetString(p, i + 1, p(i) * 2)
        i += 1 + p(i) * 2
        par.Izlazni = (p(i) And 1) = 1
        Dim podrazumevan As Boolean = p(i) = 2
        Dim tds As Byte = p(i + 1)
        i += 2
        Dim duzina As Integer
        Select Case tds
            Case &H26, &H68, &H6D, &H6E, &H6F                                  ' INTN BITN FLTN MONEYN DATETIMN
                duzina = p(i) : i += 1
            Case &H6A, &H6C                                                     ' DECIMALN NUMERICN
                par.Preciznost = p(i + 1) : par.Skala = p(i + 2) : i += 3
            Case &HA7, &HAF, &HE7, &HEF                                         ' (N)(VAR)CHAR: length, collation
                duzina = BitConverter.ToUInt16(p, i) : i += 7
            Case &HA5, &HAD                                                     ' (VAR)BINARY
                duzina = BitConverter.ToUInt16(p, i) : i += 2
            Case &H63, &H23                                                     ' NTEXT TEXT: length, collation
                i += 9
            Case &H22                                                           ' IMAGE
                i += 4
            Case Else
                ' Types outside this list, such as uniqueidentifier, date or datetime2, which SQL
                ' Server accepts, throw here; Rpc does not catch the exception, so it reaches
                ' Sluzi and the connection closes.
                Throw New NotSupportedException("TDS type 0x" & tds.ToString("X2") & " of parameter " & par.Ime)
        End Select

        ' The value's bytes (Nothing for NULL).
        Dim b As Byte() = Nothing
        Dim n As Integer
        Select Case tds
            Case &HA7, &HAF, &HE7, &HEF, &HA5, &HAD
                If duzina = &HFFFF Then
                    b = CitajPlp(p, i)
                Else
                    n = BitConverter.ToUInt16(p, i) : i += 2
                    If n <> &HFFFF Then b = Deo(p, i, n) : i += n
                End If
            Case &H63, &H23, &H22
                n = BitConverter.ToInt32(p, i) : i += 4
                If n <> -1 Then b = Deo(p, i, n) : i += n
            Case Else
                n = p(i) : i += 1
                If n > 0 Then b = Deo(p, i, n) : i += n
        End Select

        Dim v As Object = DBNull.Value
        Select Case tds
            Case &H26
                par.Tip = If(duzina = 1, "tinyint", If(duzina = 2, "smallint", If(duzina = 4, "int", "bigint")))
                If b IsNot Nothing Then v = If(b.Length = 1, CObj(b(0)), If(b.Length = 2, CObj(BitConverter.ToInt16(b, 0)),
                                           If(b.Length = 4, CObj(BitConverter.ToInt32(b, 0)), BitConverter.ToInt64(b, 0))))
            Case &H68
                par.Tip = "bit"
                If b IsNot Nothing Then v = b(0) <> 0
            Case &H6D
                par.Tip = If(duzina = 4, "real", "float")
                If b IsNot Nothing Then v = If(b.Length = 4, CObj(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
            Case &H6E
                par.Tip = "money"
                If b IsNot Nothing Then
                    Dim m As Long = If(b.Length = 4, BitConverter.ToInt32(b, 0),
                                       (CLng(BitConverter.ToInt32(b, 0)) << 32) Or BitConverter.ToUInt32(b, 4))
                    v = m / 10000D
                End If
            Case &H6F
                par.Tip = "datetime"
                If b IsNot Nothing Then
                    If b.Length = 4 Then
                        v = New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2))
                    Else
                        v = New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) / 0.3))
                    End If
                End If
            Case &H6A, &H6C
                par.Tip = "decimal"
                If b IsNot Nothing Then
                    Dim c(15) As Byte
                    Array.Copy(b, 1, c, 0, b.Length - 1)
                    v = New Decimal(BitConverter.ToInt32(c, 0), BitConverter.ToInt32(c, 4), BitConverter.ToInt32(c, 8), b(0) = 0, par.Skala)
                End If
            Case &HE7, &HEF, &H63
                par.Tip = If(tds = &H63, "ntext", If(tds = &HE7, "nvarchar", "nchar"))
                par.Duzina = If(tds = &H63 OrElse duzina = &HFFFF, -1, duzina \ 2)
                If b IsNot Nothing Then v = Encoding.Unicode.GetString(b)
            Case &HA7, &HAF, &H23
                par.Tip = If(tds = &H23, "text", If(tds = &HA7, "varchar", "char"))
                par.Duzina = If(tds = &H23 OrElse duzina = &HFFFF, -1, duzina)
                If b IsNot Nothing Then v = Ansi.GetString(b)
            Case Else
                ' SqlDbType.Timestamp arrives as binary(8).
                par.Tip = If(tds = &H22, "image", If(tds = &HAD, "timestamp", "varbinary"))
                par.Duzina = If(tds = &H22 OrElse duzina = &HFFFF, -1, duzina)
                If b IsNot Nothing Then v = b
        End Select
        par.Vrednost = v
        Return If(podrazumevan, Nothing, par)
    End Function

    Private Function Deo(p As Byte(), i As Integer, n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Array.Copy(p, i, b, 0, n)
        Return b
    End Function

    ''' <summary>A PLP value: total length (all ones for NULL), then chunks up to one of length 0.</summary>
    Private Function CitajPlp(p As Byte(), ByRef i As Integer) As Byte()
        Dim ukupno As ULong = BitConverter.ToUInt64(p, i)
        i += 8
        If ukupno = ULong.MaxValue Then Return Nothing
        Dim b As New List(Of Byte)
        Do
            Dim n As Integer = BitConverter.ToInt32(p, i)
            i += 4
            If n = 0 Then Exit Do
            b.AddRange(Deo(p, i, n))
            i += n
        Loop
        Return b.ToArray()
    End Function
End Module
