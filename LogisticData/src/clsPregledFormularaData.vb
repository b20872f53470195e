Imports Logistic.General

Public Class clsPregledFormularaData

    ''' <summary>
    ''' Reads every row of GrupeFormulara with no filter into the shared Grupe table. The aliases
    ''' rename DodavanjeGrupa to Dodavanje and FormularID to VrstaID, so these rows fit the same
    ''' column layout that the other group loaders in these classes fill.
    ''' </summary>
    Public Function DajGrupeFormulara() As DSGrupePregled.GrupeDataTable

        Dim conn As New SqlClient.SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand

        Dim da As New SqlClient.SqlDataAdapter
        Dim ds As New DSGrupePregled

        cmd.Connection = conn

        Try

            cmd.CommandText = "SELECT GrupaID,Naziv,NadGrupaID,Brisanje,DodavanjeGrupa as Dodavanje,FormularID as VrstaID,TipGrupe FROM GrupeFormulara"

            da.SelectCommand = cmd
            ' Fill opens the still-closed connection itself and closes it again afterwards, which
            ' is why no explicit Open precedes it.
            da.Fill(ds.Grupe)

            Return ds.Grupe

        Catch ex As Exception
            ' Callers always receive a plain Exception carrying the original message and inner
            ' exception, not the original exception type.
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            conn.Close()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the forms whose VrstaFormularaID is in the given list, optionally narrowed by Filter
    ''' and sorted by Naziv.
    ''' </summary>
    Public Function UcitajFormulare(ByVal Filter As String, ByVal VrstaFormularaID As ArrayList) As DSFormulari.FormulariDataTable

        Dim conn As New SqlClient.SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand

        Dim da As New SqlClient.SqlDataAdapter
        Dim ds As New DSFormulari

        Dim OznakeVrste As String = ""

        cmd.Connection = conn

        Try
            ' Each list item must convert to Integer. The ids are joined with commas, so a list
            ' holding 3 and 7 builds "3,7,", and the next line trims the trailing comma to give
            ' "3,7" for the IN clause.
            For Each oznaka As Integer In VrstaFormularaID
                OznakeVrste &= oznaka.ToString & ","
            Next
            If OznakeVrste.EndsWith(",") Then OznakeVrste = OznakeVrste.Substring(0, OznakeVrste.Length - 1)

            cmd.CommandText = "SELECT * FROM Formulari WHERE VrstaFormularaID IN (" & OznakeVrste & ")"
            ' Filter is appended verbatim after AND, so it must be a complete SQL condition over
            ' Formulari columns. A blank or whitespace-only Filter adds nothing.
            If Filter.Trim <> "" Then cmd.CommandText &= " AND " & Filter
            cmd.CommandText &= " ORDER BY Naziv"

            da.SelectCommand = cmd
            da.Fill(ds.Formulari)

            Return ds.Formulari

        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            conn.Close()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Saves a form through usp_SnimiFormular inside its own transaction. Open and BeginTransaction
    ''' run before the Try, so a failure there propagates unchanged with no rollback and no Close.
    ''' </summary>
    Public Sub SnimNoviFormular(ByVal FormularID As String, ByVal Putanja As String, ByVal Naziv As String, ByVal FormularDATA As Byte(),
                                ByVal VrstaFormularaID As Integer, ByVal TipFormulara As Integer)

        Dim conn As New SqlClient.SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand
        conn.Open()

        Dim Transaction As SqlClient.SqlTransaction = conn.BeginTransaction

        cmd.Connection = conn
        cmd.Transaction = Transaction

        Try
            'Snimanje Formulara
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "usp_SnimiFormular"

            cmd.Parameters.Clear()

            cmd.Parameters.Add("@FormularID", SqlDbType.VarChar).Value = FormularID
            cmd.Parameters.Add("@Naziv", SqlDbType.NVarChar).Value = Naziv
            cmd.Parameters.Add("@Putanja", SqlDbType.NVarChar).Value = Putanja
            ' The raw form bytes are passed whole as a single Image parameter.
            cmd.Parameters.Add("@FormularDATA", SqlDbType.Image).Value = FormularDATA
            cmd.Parameters.Add("@VrstaFormularaID", SqlDbType.Int).Value = VrstaFormularaID
            cmd.Parameters.Add("@TipFormulara", SqlDbType.Int).Value = TipFormulara

            cmd.ExecuteNonQuery()

            Transaction.Commit()

        Catch ex As Exception
            ' The rollback discards whatever the procedure did. The rethrown exception keeps only
            ' the message and drops the original inner exception.
            Transaction.Rollback()
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Reads the stored bytes of one form by its FormularID, using a parameterised query.
    ''' </summary>
    Public Function OtvoriFormular(ByVal FormularID As String) As Byte()

        Dim conn As New SqlClient.SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand
        ' This one-element array is only a starting value; the scalar result below replaces it.
        Dim FormularDATA(0) As Byte

        cmd.Connection = conn

        Try

            cmd.CommandText = "SELECT FormularDATA FROM Formulari WHERE FormularID=@FormularID"
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@FormularID", SqlDbType.VarChar).Value = FormularID

            conn.Open()

            ' ExecuteScalar yields the first column of the first row. When no row matches it
            ' returns Nothing, and the method then returns Nothing.
            FormularDATA = cmd.ExecuteScalar
            Return FormularDATA

        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            conn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Deletes a form through usp_ObrisiFormular in a transaction that is committed on success and
    ''' rolled back on any failure during execution.
    ''' </summary>
    Public Function ObrisiFormular(ByVal FormularID As String)

        Dim conn As New SqlClient.SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand

        conn.Open()

        Dim Transaction As SqlClient.SqlTransaction = conn.BeginTransaction

        cmd.Connection = conn
        cmd.Transaction = Transaction

        Try

            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "usp_ObrisiFormular"
            cmd.Parameters.Clear()

            cmd.Parameters.Add("@FormularID", SqlDbType.VarChar).Value = FormularID

            cmd.ExecuteNonQuery()

            Transaction.Commit()

        Catch ex As Exception
            Transaction.Rollback()
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try

    End Function

End Class
