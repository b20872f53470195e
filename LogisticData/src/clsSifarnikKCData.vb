' Reads, inserts, deletes and updates rows of the SifarnikKC table, moving data in and out through
' the typed DSSifarnikKC dataset and its SifarnikKCRow rows. Each method opens its own connection
' from ConnString and closes it in Finally, so no connection state is shared between calls. The
' three write methods call stored procedures inside a transaction on that connection, committing
' on success and rolling back on any error. Errors are rethrown as a new plain Exception that
' carries the original message.
Imports System.Data.SqlClient
Imports Logistic.General.GeneralFunctions


Public Class clsSifarnikKCData


    ''' <summary>
    ''' Returns a fresh dataset whose SifarnikKC table holds only the rows matching both PIB and
    ''' Postupak. When no row matches, the table is simply empty.
    ''' </summary>
    Public Function UcitajSifarnik(ByVal PIB As String, postupak As String) As General.DSSifarnikKC

        Dim Conn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand

        Dim da As New SqlDataAdapter
        Dim ds As New General.DSSifarnikKC

        Try
            cmd.Connection = Conn
            cmd.CommandText = "SELECT * FROM SifarnikKC WHERE PIB=@PIB AND Postupak=@Postupak"

            cmd.Parameters.Clear()
            cmd.Parameters.Add("@PIB", SqlDbType.VarChar).Value = PIB
            cmd.Parameters.Add("@Postupak", SqlDbType.VarChar).Value = postupak

            da.SelectCommand = cmd
            ' The connection is never opened here because Fill opens a closed connection itself
            ' and closes it again afterwards.
            da.Fill(ds.SifarnikKC)

            Return ds

        Catch ex As Exception
            ' The new exception keeps the message and the caught exception's InnerException, not
            ' the caught exception itself.
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            Conn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Inserts one row, then writes the identifier returned by the procedure back into that same
    ''' row, so the caller's row holds the stored RID afterwards.
    ''' </summary>
    Public Sub InsertSifarnikKC(ByVal objNovaStavka As General.DSSifarnikKC.SifarnikKCRow)

        Dim Conn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand
        Dim param As SqlParameter

        Dim trn As SqlTransaction

        Conn.Open()
        trn = Conn.BeginTransaction()
        cmd.Connection = Conn
        cmd.Transaction = trn

        Try
            cmd.CommandType = CommandType.StoredProcedure

            cmd.CommandText = "usp_InsertSifarnikKC"

            cmd.Parameters.Clear()
            cmd.Parameters.Add("@PIB", SqlDbType.VarChar).Value = objNovaStavka.PIB
            cmd.Parameters.Add("@VrstaResenja", SqlDbType.VarChar).Value = objNovaStavka.VrstaResenja
            cmd.Parameters.Add("@BrojResenja", SqlDbType.NVarChar).Value = objNovaStavka.BrojResenja
            cmd.Parameters.Add("@Godina", SqlDbType.Int).Value = objNovaStavka.Godina
            cmd.Parameters.Add("@CIResenja", SqlDbType.VarChar).Value = objNovaStavka.CIResenja
            cmd.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = objNovaStavka.RedniBroj
            cmd.Parameters.Add("@TarifniBroj", SqlDbType.VarChar).Value = objNovaStavka.TarifniBroj
            cmd.Parameters.Add("@Postupak", SqlDbType.VarChar).Value = objNovaStavka.Postupak
            cmd.Parameters.Add("@TrgNaziv", SqlDbType.NVarChar).Value = objNovaStavka.TrgNaziv
            cmd.Parameters.Add("@StraniNaziv", SqlDbType.NVarChar).Value = objNovaStavka.StraniNaziv
            cmd.Parameters.Add("@SifraRobe", SqlDbType.NVarChar).Value = objNovaStavka.SifraRobe

            ' @RID is InputOutput: it sends the row's current RID and receives the value the
            ' procedure assigns.
            param = New SqlParameter("@RID", SqlDbType.Int)
            param.Value = objNovaStavka.RID
            param.Direction = ParameterDirection.InputOutput
            cmd.Parameters.Add(param)

            cmd.ExecuteNonQuery()

            ' If the procedure leaves @RID null, CInt throws here, still inside Try, so the insert
            ' is rolled back.
            objNovaStavka.RID = CInt(param.Value)

            trn.Commit()

        Catch ex As Exception
            ' Open and BeginTransaction run before Try, so a failure there skips this rollback and
            ' propagates unchanged.
            trn.Rollback()
            Throw New Exception(ex.Message)
        Finally
            Conn.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Deletes by RID alone. The transaction covers just this one procedure call.
    ''' </summary>
    Public Sub ObrisiSifarnikKC(ByVal RID As Int32)

        Dim Conn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand

        Dim trn As SqlTransaction

        Conn.Open()
        trn = Conn.BeginTransaction()
        cmd.Connection = Conn
        cmd.Transaction = trn
        Try
            cmd.CommandType = CommandType.StoredProcedure

            cmd.CommandText = "usp_ObrisiSifarnikKC"

            cmd.Parameters.Clear()
            cmd.Parameters.Add("@RID", SqlDbType.Int).Value = RID

            cmd.ExecuteNonQuery()
            trn.Commit()
        Catch ex As Exception
            trn.Rollback()
            Throw New Exception(ex.Message)
        Finally
            Conn.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Sends every row of the dataset's SifarnikKC table to usp_UpdateSifarnikKC, all in one
    ''' transaction.
    ''' </summary>
    Public Sub UpdateSifarnikKC(ByVal objDSSifarnik As General.DSSifarnikKC)

        Dim Conn As New SqlConnection(ConnString)
        Dim cmd As New SqlCommand

        Dim trn As SqlTransaction

        Conn.Open()
        trn = Conn.BeginTransaction()
        cmd.Connection = Conn
        cmd.Transaction = trn
        Try
            cmd.CommandType = CommandType.StoredProcedure
            ' Rows are sent whatever their RowState, so unchanged rows are written too. An error
            ' on any row rolls back every update made earlier in the loop.
            For Each stavka As General.DSSifarnikKC.SifarnikKCRow In objDSSifarnik.SifarnikKC
                cmd.CommandText = "usp_UpdateSifarnikKC"
                cmd.Parameters.Clear()
                cmd.Parameters.Add("@RID", SqlDbType.Int).Value = stavka.RID
                cmd.Parameters.Add("@PIB", SqlDbType.VarChar).Value = stavka.PIB
                cmd.Parameters.Add("@VrstaResenja", SqlDbType.VarChar).Value = stavka.VrstaResenja
                cmd.Parameters.Add("@BrojResenja", SqlDbType.NVarChar).Value = stavka.BrojResenja
                cmd.Parameters.Add("@Godina", SqlDbType.Int).Value = stavka.Godina
                cmd.Parameters.Add("@CIResenja", SqlDbType.VarChar).Value = stavka.CIResenja
                cmd.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = stavka.RedniBroj
                cmd.Parameters.Add("@TarifniBroj", SqlDbType.VarChar).Value = stavka.TarifniBroj
                cmd.Parameters.Add("@Postupak", SqlDbType.VarChar).Value = stavka.Postupak
                cmd.Parameters.Add("@TrgNaziv", SqlDbType.NVarChar).Value = stavka.TrgNaziv
                cmd.Parameters.Add("@StraniNaziv", SqlDbType.NVarChar).Value = stavka.StraniNaziv
                cmd.Parameters.Add("@SifraRobe", SqlDbType.NVarChar).Value = stavka.SifraRobe

                cmd.ExecuteNonQuery()

            Next

            ' An empty table makes no calls and commits an empty transaction.
            trn.Commit()
        Catch ex As Exception
            trn.Rollback()
            Throw New Exception(ex.Message)
        Finally
            Conn.Close()
        End Try

    End Sub

End Class
