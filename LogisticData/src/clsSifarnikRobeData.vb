' Reads and writes rows of the SifarnikRobe table, always filtered or keyed by a PIB value or a
' RobaID, through parameterised SQL and stored procedures. Each method builds its own connection
' from GeneralFunctions.ConnString, so calls share no state and need no particular order. Writes
' run in a transaction on that connection that commits on success and rolls back on any exception,
' which is then rethrown as a new Exception. UcitajSifarnik fills a DSSifarnikRobeKomintent
' dataset whose rows UpdateRobaKomintent can later send back, and the two Proveri functions answer
' whether a matching row already exists.
Option Strict On
Imports Logistic.General
Imports System.Data.SqlClient
Public Class clsSifarnikRobeData

    ''' <summary>
    ''' Returns a new dataset whose SifarnikRobe table holds every row with the given PIB. A PIB
    ''' with no rows gives an empty table, not Nothing.
    ''' </summary>
    Public Function UcitajSifarnik(ByVal PIB As String) As DSSifarnikRobeKomintent
        Dim objConn As New SqlConnection(GeneralFunctions.ConnString)
        Dim objCmm As New SqlCommand
        Dim objData As New SqlDataAdapter
        Dim ds As New DSSifarnikRobeKomintent
        Try
            objCmm.Connection = objConn
            objCmm.CommandText = "SELECT * FROM SifarnikRobe WHERE PIB=@PIB"
            objCmm.Parameters.Clear()
            objCmm.Parameters.Add("@PIB", SqlDbType.VarChar).Value = PIB
            objData.SelectCommand = objCmm
            ' The connection is never opened here because SqlDataAdapter.Fill opens a closed
            ' connection itself and closes it again afterwards. On success the Close in Finally
            ' therefore finds it already closed.
            objData.Fill(ds.SifarnikRobe)

            Return ds
        Catch ex As Exception
            ' The caller gets a plain Exception carrying the message and inner exception of the
            ' caught one, so catching SqlException above this call will not match.
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            objConn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs usp_InsertRobaKomintent for one row and writes the key it hands back into that same
    ''' row, so the caller's dataset row holds the stored RobaID afterwards.
    ''' </summary>
    Public Sub InsertRobaKomintent(ByVal objNovaStavka As DSSifarnikRobeKomintent.SifarnikRobeRow)
        Dim objConn As New SqlConnection(GeneralFunctions.ConnString)
        Dim objCmm As New SqlCommand
        Dim objParam As SqlParameter

        objConn.Open()
        Dim myTrans As SqlTransaction
        myTrans = objConn.BeginTransaction
        objCmm.Connection = objConn
        objCmm.Transaction = myTrans
        Try
            objCmm.CommandType = CommandType.StoredProcedure
            objCmm.CommandText = "usp_InsertRobaKomintent"

            objCmm.Parameters.Clear()
            objCmm.Parameters.Add("@PIB", SqlDbType.VarChar).Value = objNovaStavka.PIB
            objCmm.Parameters.Add("@SifraRobe", SqlDbType.NVarChar).Value = objNovaStavka.SifraRobe
            objCmm.Parameters.Add("@NazivRobe", SqlDbType.NVarChar).Value = objNovaStavka.NazivRobe
            objCmm.Parameters.Add("@TarifnaOznaka", SqlDbType.NVarChar).Value = objNovaStavka.TarifnaOznaka
            objCmm.Parameters.Add("@JM", SqlDbType.NVarChar).Value = objNovaStavka.JM
            objCmm.Parameters.Add("@ZemljaPorekla", SqlDbType.NVarChar).Value = objNovaStavka.ZemljaPorekla

            ' The parameter is InputOutput, so the row's current RobaID is sent in, and whatever
            ' value the procedure leaves in it is read back after ExecuteNonQuery.
            objParam = New SqlParameter("@RobaID", SqlDbType.BigInt)
            objParam.Value = objNovaStavka.RobaID
            objParam.Direction = ParameterDirection.InputOutput
            objCmm.Parameters.Add(objParam)

            objCmm.ExecuteNonQuery()
            ' If the procedure leaves the output as DBNull, this cast throws. The Catch below then
            ' rolls the insert back, and the row keeps its old RobaID because the assignment never
            ' completed.
            objNovaStavka.RobaID = CType(objParam.Value, Long)

            myTrans.Commit()
        Catch ex As Exception
            myTrans.Rollback()
            ' Only the message is kept. The original exception object and its type are not
            ' attached to the new one.
            Throw New Exception(ex.Message)
        Finally
            objConn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Deletes a single row by key through usp_ObrisiRobaKomintent. The Integer argument widens
    ''' into the BigInt parameter.
    ''' </summary>
    Public Sub ObrisiRobaKomintent(ByVal RobaID As Integer)
        Dim objConn As New SqlConnection(GeneralFunctions.ConnString)
        Dim objCmm As New SqlCommand

        objConn.Open()
        Dim myTrans As SqlTransaction
        myTrans = objConn.BeginTransaction
        objCmm.Connection = objConn
        objCmm.Transaction = myTrans
        Try
            objCmm.CommandType = CommandType.StoredProcedure
            objCmm.CommandText = "usp_ObrisiRobaKomintent"

            objCmm.Parameters.Clear()
            objCmm.Parameters.Add("@RobaID", SqlDbType.BigInt).Value = RobaID
            objCmm.ExecuteNonQuery()
            myTrans.Commit()
        Catch ex As Exception
            myTrans.Rollback()
            Throw New Exception(ex.Message)
        Finally
            objConn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when at least one row under this PIB has the given SifraRobe. For example, a
    ''' count of 2 still returns True, and 0 returns False.
    ''' </summary>
    Public Function ProveriSifruRobe(ByVal sifra As String, ByVal PIB As String) As Boolean
        Dim objConn As New SqlConnection(GeneralFunctions.ConnString)
        Dim objCmm As New SqlCommand
        Dim br As Integer
        Try
            objCmm.Connection = objConn
            objConn.Open()
            ' COUNT always yields exactly one row, so ExecuteScalar returns a number, which is 0
            ' when nothing matches, rather than Nothing.
            objCmm.CommandText = "SELECT COUNT(RobaID) FROM SifarnikRobe WHERE SifraRobe=@SifraRobe AND PIB = @PIB"
            objCmm.Parameters.Clear()
            objCmm.Parameters.Add("@SifraRobe", SqlDbType.NVarChar).Value = sifra
            objCmm.Parameters.Add("@PIB", SqlDbType.NVarChar).Value = PIB
            br = CType(objCmm.ExecuteScalar, Integer)
            Return br > 0
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            objConn.Close()
            objConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Works like ProveriSifruRobe, but a row only counts if SifraRobe, NazivRobe and TarifnaOznaka
    ''' all match exactly under the same PIB. The tb argument is what is compared with
    ''' TarifnaOznaka.
    ''' </summary>
    Public Function ProveriRobu(ByVal sifra As String, ByVal naziv As String, ByVal tb As String, ByVal PIB As String) As Boolean
        Dim objConn As New SqlConnection(GeneralFunctions.ConnString)
        Dim objCmm As New SqlCommand
        Dim br As Integer
        Try
            objCmm.Connection = objConn
            objConn.Open()
            objCmm.CommandText = "SELECT COUNT(RobaID) FROM SifarnikRobe WHERE SifraRobe=@SifraRobe AND NazivRobe=@NazivRobe AND TarifnaOznaka=@TarifnaOznaka AND PIB = @PIB"
            objCmm.Parameters.Clear()
            objCmm.Parameters.Add("@SifraRobe", SqlDbType.NVarChar).Value = sifra
            objCmm.Parameters.Add("@NazivRobe", SqlDbType.NVarChar).Value = naziv
            objCmm.Parameters.Add("@TarifnaOznaka", SqlDbType.NVarChar).Value = tb
            objCmm.Parameters.Add("@PIB", SqlDbType.NVarChar).Value = PIB
            br = CType(objCmm.ExecuteScalar, Integer)
            Return br > 0
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            objConn.Close()
            objConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Calls usp_UpdateRobaKomintent once per row of the passed dataset, reusing one command on one
    ''' connection for all of them.
    ''' </summary>
    Public Sub UpdateRobaKomintent(ByVal objDSSifarnik As DSSifarnikRobeKomintent)
        Dim objConn As New SqlConnection(GeneralFunctions.ConnString)
        Dim objCmm As New SqlCommand

        objConn.Open()
        Dim myTrans As SqlTransaction
        myTrans = objConn.BeginTransaction
        objCmm.Connection = objConn
        objCmm.Transaction = myTrans
        Try
            objCmm.CommandType = CommandType.StoredProcedure
            ' Every row in the table that is not deleted is sent, whatever else its row state,
            ' inside one transaction. One failing row rolls back the whole batch, and an empty
            ' table commits nothing.
            For Each objStavka As DSSifarnikRobeKomintent.SifarnikRobeRow In objDSSifarnik.SifarnikRobe
                ' Reading a column of a deleted DataRow throws, so these rows must be skipped
                ' before any parameter is built from them.
                If objStavka.RowState = DataRowState.Deleted Then Continue For
                objCmm.CommandText = "usp_UpdateRobaKomintent"

                ' The command is reused across iterations, so its parameters are cleared each
                ' pass. Without this, the second row would add duplicate parameter names.
                objCmm.Parameters.Clear()
                objCmm.Parameters.Add("@RobaID", SqlDbType.BigInt).Value = objStavka.RobaID
                objCmm.Parameters.Add("@PIB", SqlDbType.VarChar).Value = objStavka.PIB
                objCmm.Parameters.Add("@SifraRobe", SqlDbType.NVarChar).Value = objStavka.SifraRobe
                objCmm.Parameters.Add("@NazivRobe", SqlDbType.NVarChar).Value = objStavka.NazivRobe
                objCmm.Parameters.Add("@TarifnaOznaka", SqlDbType.NVarChar).Value = objStavka.TarifnaOznaka
                objCmm.Parameters.Add("@JM", SqlDbType.NVarChar).Value = objStavka.JM
                objCmm.Parameters.Add("@ZemljaPorekla", SqlDbType.NVarChar).Value = objStavka.ZemljaPorekla
                objCmm.ExecuteNonQuery()
            Next
            myTrans.Commit()
        Catch ex As Exception
            myTrans.Rollback()
            Throw New Exception(ex.Message)
        Finally
            objConn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Calls usp_ObrisiSifarnikRobe with a PIB and SifraRobe pair instead of a RobaID. How many
    ''' rows it removes is decided by that procedure.
    ''' </summary>
    Public Sub ObrisiSifarnikRobe(ByVal PIB As String, ByVal SifraRobe As String)
        Dim objConn As New SqlConnection(GeneralFunctions.ConnString)
        Dim objCmm As New SqlCommand

        objConn.Open()
        Dim myTrans As SqlTransaction
        myTrans = objConn.BeginTransaction
        objCmm.Connection = objConn
        objCmm.Transaction = myTrans
        Try
            objCmm.CommandType = CommandType.StoredProcedure
            objCmm.CommandText = "usp_ObrisiSifarnikRobe"

            objCmm.Parameters.Clear()
            objCmm.Parameters.Add("@PIB", SqlDbType.VarChar).Value = PIB
            objCmm.Parameters.Add("@SifraRobe", SqlDbType.NVarChar).Value = SifraRobe
            objCmm.ExecuteNonQuery()
            myTrans.Commit()
        Catch ex As Exception
            myTrans.Rollback()
            Throw New Exception(ex.Message)
        Finally
            objConn.Close()
        End Try
    End Sub

End Class
