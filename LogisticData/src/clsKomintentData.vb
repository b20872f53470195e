Imports Logistic.General
Imports System.Data.SqlClient

''' <summary>
''' Each write method opens its connection, begins a transaction on it, and commits or rolls back
''' before closing. Each load method instead lets SqlDataAdapter.Fill open and close the connection
''' itself.
''' </summary>
Public Class clsKomintentData
    ''' <summary>
    ''' Fill opens the closed connection and closes it again, so no explicit Open is needed. The
    ''' result holds every Komintent column, sorted by Naziv, in a table named "Komintent".
    ''' </summary>
    Public Function UcitajKomintente() As DataTable
        Dim dttKomintent As New DataTable("Komintent")
        Dim da As New SqlDataAdapter
        Dim conn As New SqlClient.SqlConnection(GeneralFunctions.ConnString)
        Dim cmd As New SqlCommand

        cmd.Connection = conn
        cmd.CommandText = "SELECT * FROM Komintent ORDER BY Naziv"
        da.SelectCommand = cmd
        da.Fill(dttKomintent)

        Return dttKomintent
    End Function

    Public Function UcitajKomintenta() As General.clsKomintent

    End Function

    ''' <summary>
    ''' Inserts or updates through usp_SnimiKomintenta in one transaction. The connection is opened
    ''' and the transaction begun before the Try, so a failure at that point propagates directly and
    ''' never reaches the rollback.
    ''' </summary>
    Public Sub SnimiKomintenta(ByVal Komintent As General.clsKomintent)
        Dim conn As New SqlClient.SqlConnection(GeneralFunctions.ConnString)
        Dim cmd As New SqlCommand

        conn.Open()
        Dim trans As SqlTransaction = conn.BeginTransaction()
        cmd.Connection = conn
        cmd.Transaction = trans

        Try
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "usp_SnimiKomintenta"

            cmd.Parameters.Clear()
            cmd.Parameters.Add("@Naziv", SqlDbType.NVarChar).Value = Komintent.Naziv
            cmd.Parameters.Add("@Adresa", SqlDbType.NVarChar).Value = Komintent.Adresa
            cmd.Parameters.Add("@PostBroj", SqlDbType.NVarChar).Value = Komintent.PostBroj
            cmd.Parameters.Add("@Mesto", SqlDbType.NVarChar).Value = Komintent.Mesto
            cmd.Parameters.Add("@Email", SqlDbType.NVarChar).Value = Komintent.Email
            cmd.Parameters.Add("@Telefon", SqlDbType.NVarChar).Value = Komintent.Telefon
            cmd.Parameters.Add("@Kontakt", SqlDbType.NVarChar).Value = Komintent.Kontakt
            cmd.Parameters.Add("@PIB", SqlDbType.NVarChar).Value = Komintent.PIB
            cmd.Parameters.Add("@ZiroRacun", SqlDbType.NVarChar).Value = Komintent.ZiroRacun
            cmd.Parameters.Add("@MaticniBroj", SqlDbType.NVarChar).Value = Komintent.MaticniBroj
            ' The procedure parameter @ZP is filled from the Zemlja property, not from a property
            ' of the same name.
            cmd.Parameters.Add("@ZP", SqlDbType.NVarChar).Value = Komintent.Zemlja

            ' @KomintentID is both sent and read back. The object's current ID goes in, and after
            ' execution the parameter holds whatever value the procedure set.
            Dim pKomintentID As New SqlParameter("@KomintentID", SqlDbType.BigInt)
            pKomintentID.Value = Komintent.KomintentID
            pKomintentID.Direction = ParameterDirection.InputOutput
            cmd.Parameters.Add(pKomintentID)

            cmd.ExecuteNonQuery()
            ' Only an object with ID 0 takes the returned key, so a new Komintent leaves this call
            ' holding its database ID. A nonzero ID is kept as it was, even if the procedure
            ' changed the output.
            If Komintent.KomintentID = 0 Then
                Komintent.KomintentID = pKomintentID.Value
            End If
            trans.Commit()
        Catch ex As Exception
            ' The rollback runs before the rethrow so that no partial save remains; Finally then
            ' closes the connection.
            trans.Rollback()
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Deletes through usp_ObrisiKomintenta in its own transaction. The Integer argument is sent as
    ''' a BigInt parameter.
    ''' </summary>
    Public Sub ObrisiKomintenta(ByVal KomintentID As Integer)
        Dim conn As New SqlClient.SqlConnection(GeneralFunctions.ConnString)
        Dim cmd As New SqlCommand

        conn.Open()
        Dim trans As SqlTransaction = conn.BeginTransaction()
        cmd.Connection = conn
        cmd.Transaction = trans

        Try
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "usp_ObrisiKomintenta"
            cmd.Parameters.Clear()

            cmd.Parameters.Add("@KomintentID", SqlDbType.BigInt).Value = KomintentID

            cmd.ExecuteNonQuery()

            trans.Commit()

        Catch ex As Exception
            trans.Rollback()
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Loads the whole CrnaLista table, ordered by Naziv, into the CrnaLista table of a new typed
    ''' DSCrnaLista dataset; the adapter opens and closes the connection itself.
    ''' </summary>
    Public Function UcitajCrnuListu() As General.DSCrnaLista
        Dim DS As New General.DSCrnaLista
        Dim da As New SqlDataAdapter
        Dim conn As New SqlClient.SqlConnection(GeneralFunctions.ConnString)
        Dim cmd As New SqlCommand

        cmd.Connection = conn
        cmd.CommandText = "SELECT * FROM CrnaLista order by Naziv"
        da.SelectCommand = cmd
        da.Fill(DS.CrnaLista)

        Return DS

    End Function

    ''' <summary>
    ''' Passes all four values to usp_SnimiCrnuListu in one transaction and commits. Any error rolls
    ''' the call back and is rethrown with only its message.
    ''' </summary>
    Public Sub SnimiKomintentaCrnaLista(ByVal PIB As String, ByVal Naziv As String, ByVal Napomena As String, ByVal Status As Integer)
        Dim conn As New SqlClient.SqlConnection(GeneralFunctions.ConnString)
        Dim cmd As New SqlCommand

        conn.Open()
        Dim trans As SqlTransaction = conn.BeginTransaction()
        cmd.Connection = conn
        cmd.Transaction = trans

        Try
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "usp_SnimiCrnuListu"

            cmd.Parameters.Clear()

            cmd.Parameters.Add("@PIB", SqlDbType.VarChar).Value = PIB
            cmd.Parameters.Add("@Naziv", SqlDbType.NVarChar).Value = Naziv
            cmd.Parameters.Add("@Napomena", SqlDbType.NVarChar).Value = Napomena
            cmd.Parameters.Add("@Status", SqlDbType.TinyInt).Value = Status

            cmd.ExecuteNonQuery()
            trans.Commit()
        Catch ex As Exception
            trans.Rollback()
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
    End Sub

    Public Sub ObrisiKomintentaCrnaLista(ByVal PIB As String)
        Dim conn As New SqlClient.SqlConnection(GeneralFunctions.ConnString)
        Dim cmd As New SqlCommand

        conn.Open()
        Dim trans As SqlTransaction = conn.BeginTransaction()
        cmd.Connection = conn
        cmd.Transaction = trans

        Try
            cmd.CommandType = CommandType.Text
            ' Removes every CrnaLista row with this PIB. A PIB with no rows deletes nothing and
            ' still commits.
            cmd.CommandText = "DELETE CrnaLista WHERE PIB=@PIB"

            cmd.Parameters.Clear()

            cmd.Parameters.Add("@PIB", SqlDbType.VarChar).Value = PIB

            cmd.ExecuteNonQuery()
            trans.Commit()
        Catch ex As Exception
            trans.Rollback()
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the Status for this PIB, reading a null Status as 0. When no row matches,
    ''' ExecuteScalar returns Nothing and CType turns that into 0 as well. So 0 is returned both for
    ''' a stored status of 0 and for a PIB absent from CrnaLista.
    ''' </summary>
    Public Function VratiStatusKomintentCrnaLista(ByVal PIB As String) As Integer
        Dim conn As New SqlClient.SqlConnection(GeneralFunctions.ConnString)
        Dim cmd As New SqlCommand

        conn.Open()
        cmd.Connection = conn
        Try
            cmd.CommandType = CommandType.Text
            cmd.CommandText = "SELECT ISNULL(Status,0) FROM CrnaLista WHERE PIB=@PIB"

            cmd.Parameters.Clear()

            cmd.Parameters.Add("@PIB", SqlDbType.VarChar).Value = PIB

            ' If several rows share the PIB, ExecuteScalar takes the first column of whichever row
            ' comes back first.
            Dim Status As Integer = CType(cmd.ExecuteScalar, Integer)

            Return Status
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            conn.Close()
        End Try

    End Function
End Class
