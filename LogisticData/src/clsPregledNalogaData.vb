Imports Logistic.General

Public Class clsPregledNalogaData

    ''' <summary>
    ''' Loads every row of GrupeNaloga into the shared Grupe layout. Dodavanje is the constant 0 on
    ''' each row, and VrstaNalogaID is exposed as VrstaID.
    ''' </summary>
    Public Function DajGrupeNaloga() As DSGrupePregled.GrupeDataTable

        Dim conn As New SqlClient.SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand

        Dim da As New SqlClient.SqlDataAdapter
        Dim ds As New DSGrupePregled

        cmd.Connection = conn

        Try

            cmd.CommandText = "SELECT GrupaID,Naziv,NadGrupaID,Brisanje,0 as Dodavanje,VrstaNalogaID as VrstaID,TipGrupe FROM GrupeNaloga"

            da.SelectCommand = cmd
            da.Fill(ds.Grupe)

            Return ds.Grupe

        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            conn.Close()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns vNalogCarinjenje rows whose id column, chosen by TipGrupe, is in the given list and
    ''' whose Datum lies in the date range, sorted by Broj.
    ''' </summary>
    Public Function UcitajNaloge(ByVal VrstaNalogaID As ArrayList, ByVal TipGrupe As Integer, ByVal DatumOD As Date, ByVal DatumDO As Date, ByVal Filter As String) As DSNalozi.vNalogCarinjenjeDataTable

        Dim conn As New SqlClient.SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand

        Dim da As New SqlClient.SqlDataAdapter
        Dim ds As New DSNalozi

        Dim OznakeVrste As String = ""
        Dim UslovDatuma As String = ""

        cmd.Connection = conn
        ' This loop runs before the Try, so an item that cannot convert to Integer throws directly
        ' rather than through the rewrapping Catch.
        For Each oznaka As Integer In VrstaNalogaID
            OznakeVrste &= oznaka.ToString & ","
        Next
        If OznakeVrste.EndsWith(",") Then OznakeVrste = OznakeVrste.Substring(0, OznakeVrste.Length - 1)

        UslovDatuma = "Datum BETWEEN @DatumOD AND @DatumDO"

        Try
            cmd.CommandText = "SELECT * FROM vNalogCarinjenje "
            ' TipGrupe 1 matches the ids against VrstaNalogaID and 2 against ERPStatus. For any
            ' other value no WHERE is added, so neither the list nor the dates restrict the rows.
            Select Case TipGrupe
                Case 1 'VrstaNaloga
                    cmd.CommandText &= "WHERE VrstaNalogaID IN (" & OznakeVrste & ") And " & UslovDatuma
                Case 2 'Zaduzen
                    cmd.CommandText &= "WHERE ERPStatus IN (" & OznakeVrste & ") And " & UslovDatuma
            End Select
            ' Filter must be a complete SQL condition on the view's columns; it is appended
            ' verbatim after AND.
            If Filter.Trim <> "" Then cmd.CommandText &= " AND " & Filter
            cmd.CommandText &= " ORDER BY Broj"

            cmd.Parameters.Clear()
            cmd.Parameters.Add("@DatumOD", SqlDbType.DateTime).Value = DatumOD
            ' The end bound is moved to the last second of its day: whatever time DatumDO carries
            ' on day D becomes D at 23:59:59, so BETWEEN covers that whole day. DatumOD keeps
            ' whatever time it has.
            cmd.Parameters.Add("@DatumDO", SqlDbType.DateTime).Value = DatumDO.Date.AddDays(1).AddSeconds(-1)
            da.SelectCommand = cmd
            da.Fill(ds.vNalogCarinjenje)

            Return ds.vNalogCarinjenje

        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            conn.Close()
            conn.Dispose()
        End Try

    End Function

End Class
