' Reads and writes organizational units in the OrgJed table. Loads run a plain SELECT through a
' SqlDataAdapter into the typed DSOrgJed set. Each save opens its own connection, begins a
' transaction and calls one stored procedure with fields copied from a clsOrgJed. It then commits,
' or rolls back and rethrows a plain Exception that carries only the original message.
' SnimiOrgJed, AzurirajOrgJed and SnimiDefaultOrgJed all call usp_SnimiOrgJed; InsertOrgJed alone
' calls usp_InsertOrgJed and sends no IsCurrent value.
Imports System.Data.SqlClient

Public Class clsOrgJedData

    ''' <summary>
    ''' Returns every OrgJed row; an empty table yields an empty set, not Nothing.
    ''' </summary>
    Public Function UcitajOrgJedinice() As General.DSOrgJed
        Dim UcitaniDS As General.DSOrgJed = New General.DSOrgJed
        Dim objAdapter As New SqlDataAdapter
        Dim objConnection As SqlConnection = New SqlConnection(General.GeneralFunctions.ConnString)
        Dim objCommand As New SqlCommand

        objCommand.Connection = objConnection
        objCommand.CommandText = "SELECT * FROM OrgJed"

        objAdapter.SelectCommand = objCommand

        ' Fill opens and closes the connection itself because it receives it closed, so no
        ' explicit Open or Close is needed here.
        objAdapter.Fill(UcitaniDS.OrgJed)

        Return UcitaniDS
    End Function


    Public Sub SnimiOrgJed(objOrgJed As General.clsOrgJed)
        Dim objConnection As New SqlConnection(General.GeneralFunctions.ConnString)
        Dim objCommand As New SqlCommand
        ' Open and BeginTransaction run before the Try, so a failure there reaches the caller
        ' unwrapped and leaves nothing to roll back.
        objConnection.Open()
        Dim objTransaction As SqlTransaction

        objTransaction = objConnection.BeginTransaction

        objCommand.Connection = objConnection
        objCommand.Transaction = objTransaction

        Try
            objCommand.CommandType = CommandType.StoredProcedure
            objCommand.CommandText = "usp_SnimiOrgJed"
            ' Parameter names must match those declared by usp_SnimiOrgJed; IsCurrent is passed
            ' through from the object as a bit.
            objCommand.Parameters.Clear()

            objCommand.Parameters.Add("@OrgJedID", SqlDbType.VarChar).Value = objOrgJed.OrgJedID
            objCommand.Parameters.Add("@Naziv", SqlDbType.NVarChar).Value = objOrgJed.Naziv
            objCommand.Parameters.Add("@Mesto", SqlDbType.NVarChar).Value = objOrgJed.Mesto
            objCommand.Parameters.Add("@OJNAPID", SqlDbType.NVarChar).Value = objOrgJed.OJNAPID
            objCommand.Parameters.Add("@IsCurrent", SqlDbType.Bit).Value = objOrgJed.IsCurrent
            objCommand.ExecuteNonQuery()
            objTransaction.Commit()

        Catch ex As Exception
            ' Rollback undoes the procedure's work on any failure, and Finally closes the
            ' connection on every path.
            objTransaction.Rollback()
            Throw New Exception(ex.Message)
        Finally
            objConnection.Close()
        End Try
    End Sub

    Public Sub InsertOrgJed(objOrgJed As General.clsOrgJed)
        Dim objConnection As New SqlConnection(General.GeneralFunctions.ConnString)
        Dim objCommand As New SqlCommand
        objConnection.Open()
        Dim objTransaction As SqlTransaction

        objTransaction = objConnection.BeginTransaction

        objCommand.Connection = objConnection
        objCommand.Transaction = objTransaction

        Try
            objCommand.CommandType = CommandType.StoredProcedure
            objCommand.CommandText = "usp_InsertOrgJed"
            objCommand.Parameters.Clear()

            objCommand.Parameters.Add("@OrgJedID", SqlDbType.VarChar).Value = objOrgJed.OrgJedID
            objCommand.Parameters.Add("@Naziv", SqlDbType.NVarChar).Value = objOrgJed.Naziv
            objCommand.Parameters.Add("@Mesto", SqlDbType.NVarChar).Value = objOrgJed.Mesto
            objCommand.Parameters.Add("@OJNAPID", SqlDbType.NVarChar).Value = objOrgJed.OJNAPID
            ' Errors raised inside usp_InsertOrgJed surface here as exceptions and lead to the
            ' rollback below.
            objCommand.ExecuteNonQuery()
            objTransaction.Commit()

        Catch ex As Exception
            objTransaction.Rollback()
            Throw New Exception(ex.Message)
        Finally
            objConnection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Sends the same procedure and parameters as SnimiOrgJed, so both methods go through identical
    ''' save logic.
    ''' </summary>
    Public Sub AzurirajOrgJed(objOrgJed As General.clsOrgJed)
        Dim objConnection As New SqlConnection(General.GeneralFunctions.ConnString)
        Dim objCommand As New SqlCommand
        objConnection.Open()
        Dim objTransaction As SqlTransaction

        objTransaction = objConnection.BeginTransaction

        objCommand.Connection = objConnection
        objCommand.Transaction = objTransaction

        Try
            objCommand.CommandType = CommandType.StoredProcedure
            objCommand.CommandText = "usp_SnimiOrgJed"
            objCommand.Parameters.Clear()

            objCommand.Parameters.Add("@OrgJedID", SqlDbType.VarChar).Value = objOrgJed.OrgJedID
            objCommand.Parameters.Add("@Naziv", SqlDbType.NVarChar).Value = objOrgJed.Naziv
            objCommand.Parameters.Add("@Mesto", SqlDbType.NVarChar).Value = objOrgJed.Mesto
            objCommand.Parameters.Add("@OJNAPID", SqlDbType.NVarChar).Value = objOrgJed.OJNAPID
            objCommand.Parameters.Add("@IsCurrent", SqlDbType.Bit).Value = objOrgJed.IsCurrent
            objCommand.ExecuteNonQuery()
            objTransaction.Commit()

        Catch ex As Exception
            objTransaction.Rollback()
            Throw New Exception(ex.Message)
        Finally
            objConnection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Saves through usp_SnimiOrgJed like SnimiOrgJed, but ignores objOrgJed.IsCurrent and always
    ''' sends 1, so the unit is saved as the current one.
    ''' </summary>
    Public Sub SnimiDefaultOrgJed(objOrgJed As General.clsOrgJed)
        Dim objConnection As New SqlConnection(General.GeneralFunctions.ConnString)
        Dim objCommand As New SqlCommand
        objConnection.Open()
        Dim objTransaction As SqlTransaction

        objTransaction = objConnection.BeginTransaction

        objCommand.Connection = objConnection
        objCommand.Transaction = objTransaction

        Try
            objCommand.CommandType = CommandType.StoredProcedure
            objCommand.CommandText = "usp_SnimiOrgJed"
            objCommand.Parameters.Clear()

            objCommand.Parameters.Add("@OrgJedID", SqlDbType.VarChar).Value = objOrgJed.OrgJedID
            objCommand.Parameters.Add("@Naziv", SqlDbType.NVarChar).Value = objOrgJed.Naziv
            objCommand.Parameters.Add("@Mesto", SqlDbType.NVarChar).Value = objOrgJed.Mesto
            objCommand.Parameters.Add("@OJNAPID", SqlDbType.NVarChar).Value = objOrgJed.OJNAPID
            objCommand.Parameters.Add("@IsCurrent", SqlDbType.NVarChar).Value = 1
            objCommand.ExecuteNonQuery()
            objTransaction.Commit()

        Catch ex As Exception
            objTransaction.Rollback()
            Throw New Exception(ex.Message)
        Finally
            objConnection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Returns only rows flagged IsCurrent = 1; the set may hold none or several rows, because
    ''' nothing here limits the count.
    ''' </summary>
    Public Function UcitajDefaultOrgJedinicu() As General.DSOrgJed
        Dim UcitaniDS As General.DSOrgJed = New General.DSOrgJed
        Dim objAdapter As New SqlDataAdapter
        Dim objConnection As SqlConnection = New SqlConnection(General.GeneralFunctions.ConnString)
        Dim objCommand As New SqlCommand

        objCommand.Connection = objConnection
        objCommand.CommandText = "SELECT * FROM OrgJed WHERE IsCurrent = 1"

        objAdapter.SelectCommand = objCommand

        ' As in UcitajOrgJedinice, the adapter manages the connection, and query errors propagate
        ' without being wrapped.
        objAdapter.Fill(UcitaniDS.OrgJed)

        Return UcitaniDS
    End Function
End Class
