Imports Logistic.General

Public Class clsPregledPropisaData

    ''' <summary>
    ''' Fills the shared Grupe table from GrupePropisa, mapping PropisID to VrstaID and supplying 0
    ''' for Dodavanje on every row.
    ''' </summary>
    Public Function DajGrupePropisa() As DSGrupePregled.GrupeDataTable

        Dim conn As New SqlClient.SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand

        Dim da As New SqlClient.SqlDataAdapter
        Dim ds As New DSGrupePregled

        cmd.Connection = conn

        Try

            cmd.CommandText = "SELECT GrupaID,Naziv,NadGrupaID,Brisanje,0 as Dodavanje,PropisID as VrstaID,TipGrupe FROM GrupePropisa"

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
    ''' Returns five named columns from vPropisi for regulations whose VrstaPropisaID is in the
    ''' list, optionally narrowed by Filter and ordered by Naziv.
    ''' </summary>
    Public Function UcitajPropise(ByVal Filter As String, ByVal VrstaPropisaID As ArrayList) As DSPropisi.PropisiDataTable

        Dim conn As New SqlClient.SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand

        Dim da As New SqlClient.SqlDataAdapter
        Dim ds As New DSPropisi

        Dim OznakeVrste As String = ""

        cmd.Connection = conn

        Try

            ' Each element must convert to Integer. For example, a list holding 4 and 9 builds
            ' "4,9," and the trimming step below leaves "4,9".
            For Each oznaka As Integer In VrstaPropisaID
                OznakeVrste &= oznaka.ToString & ","
            Next
            If OznakeVrste.EndsWith(",") Then OznakeVrste = OznakeVrste.Substring(0, OznakeVrste.Length - 1)

            cmd.CommandText = "SELECT PropisID,Naziv,VrstaPropisaID,Datum,TipPropisa " _
                            & "FROM vPropisi " _
                            & " WHERE VrstaPropisaID IN (" & OznakeVrste & ")"

            ' Filter goes into the SQL verbatim after AND; an empty or whitespace-only value
            ' leaves the type condition alone.
            If Filter.Trim <> "" Then cmd.CommandText &= " AND " & Filter
            cmd.CommandText &= " Order By Naziv"

            da.SelectCommand = cmd
            ' Fill opens and closes the connection on its own because it finds it closed.
            da.Fill(ds.Propisi)

            Return ds.Propisi

        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            conn.Close()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Saves a regulation through usp_SnimiPropis in its own transaction. Opening the connection
    ''' and starting the transaction happen before the Try, so failures there skip the rollback and
    ''' the Close.
    ''' </summary>
    Public Sub SnimiPropis(ByVal PropisID As String, ByVal Naziv As String, ByVal VrstaPropisaID As Integer, ByVal PropisDATA As Byte(), ByVal TipPropisa As Integer)

        Dim conn As New SqlClient.SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand

        conn.Open()

        Dim Transaction As SqlClient.SqlTransaction = conn.BeginTransaction

        cmd.Connection = conn
        cmd.Transaction = Transaction

        Try
            'Snimanje Propisa
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "usp_SnimiPropis"

            cmd.Parameters.Clear()

            cmd.Parameters.Add("@PropisID", SqlDbType.VarChar).Value = PropisID
            cmd.Parameters.Add("@Naziv", SqlDbType.NVarChar).Value = Naziv
            ' The document bytes are sent whole as an Image parameter.
            cmd.Parameters.Add("@PropisDATA", SqlDbType.Image).Value = PropisDATA
            cmd.Parameters.Add("@VrstaPropisaID", SqlDbType.Int).Value = VrstaPropisaID
            cmd.Parameters.Add("@TipPropisa", SqlDbType.Int).Value = TipPropisa
            ' Datum is taken from the local clock of the machine running this code at save time,
            ' not from the caller.
            cmd.Parameters.Add("@Datum", SqlDbType.DateTime).Value = Now

            cmd.ExecuteNonQuery()

            Transaction.Commit()

        Catch ex As Exception
            ' Rolls back the procedure's changes, then rethrows with only the message, so the
            ' original inner exception is lost.
            Transaction.Rollback()
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Reads the stored bytes of one regulation by PropisID, using a parameterised query.
    ''' </summary>
    Public Function OtvoriPropis(ByVal PropisID As String) As Byte()

        Dim conn As New SqlClient.SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand
        Dim PropisDATA(0) As Byte

        cmd.Connection = conn

        Try

            cmd.CommandText = "SELECT PropisDATA FROM Propisi WHERE PropisID=@PropisID"
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@PropisID", SqlDbType.VarChar).Value = PropisID

            conn.Open()

            ' With no matching row ExecuteScalar returns Nothing, which replaces the one-byte
            ' starting array and is returned to the caller.
            PropisDATA = cmd.ExecuteScalar
            Return PropisDATA

        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            conn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Deletes a regulation through usp_ObrisiPropis, committing on success and rolling back if the
    ''' procedure fails.
    ''' </summary>
    Public Sub ObrisiPropis(ByVal PropisID As String)

        Dim conn As New SqlClient.SqlConnection(ConnString)
        Dim cmd As New SqlClient.SqlCommand

        conn.Open()

        Dim Transaction As SqlClient.SqlTransaction = conn.BeginTransaction

        cmd.Connection = conn
        cmd.Transaction = Transaction

        Try

            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "usp_ObrisiPropis"
            cmd.Parameters.Clear()

            cmd.Parameters.Add("@PropisID", SqlDbType.VarChar).Value = PropisID

            cmd.ExecuteNonQuery()

            Transaction.Commit()

        Catch ex As Exception
            Transaction.Rollback()
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try

    End Sub

End Class
