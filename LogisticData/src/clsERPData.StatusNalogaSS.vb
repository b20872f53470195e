' Changes the state of NalogSS records identified by BrojNaloga, and loads the OrgJed table. Each
' of the five update methods opens its own connection and begins a transaction. It then runs one
' parameterized command, which is either a stored procedure or an inline UPDATE, and commits. On
' any error it rolls back and throws a new Exception that carries the original message. The ERP
' variants set StatusNaloga in the table directly (2 to cancel, 1 to confirm), while the other two
' leave the change to stored procedures. The methods share no state and can be called in any
' order.
Imports System.Data.SqlClient
Imports Logistic.General

Partial Public Class clsERPData

    ''' <summary>
    ''' Cancels the order by running usp_StornirajNalogSS inside a transaction of its own. What the
    ''' procedure changes is decided in the database, not here.
    ''' </summary>
    Public Sub StornirajNalogSS(ByVal BrojNaloga As System.String)
        Dim Conn As New SqlConnection(GeneralFunctions.ConnString)
        Dim Comm As New SqlCommand
        Dim Transakcija As SqlTransaction

        ' With StoredProcedure, CommandText holds only the procedure name, and arguments are bound
        ' by parameter name.
        Comm.CommandType = CommandType.StoredProcedure
        Comm.CommandText = "usp_StornirajNalogSS"

        Try
            Conn.Open()
            Comm.Connection = Conn
            Transakcija = Conn.BeginTransaction

            Comm.Parameters.Clear()
            ' No size is given, so SqlClient infers the parameter size from the length of the
            ' string value.
            Comm.Parameters.Add("@BrojNaloga", SqlDbType.VarChar).Value = BrojNaloga

            ' SqlClient refuses to run a command on a connection with a pending local transaction
            ' unless the command is enlisted in that transaction.
            Comm.Transaction = Transakcija
            Comm.ExecuteNonQuery()

            Transakcija.Commit()
        Catch Ex As Exception
            ' Transakcija is still Nothing when Open or BeginTransaction failed, so rollback is
            ' attempted only after a transaction was started.
            If Transakcija IsNot Nothing Then Transakcija.Rollback()
            Throw New Exception(Ex.Message)
        Finally
            ' Runs on both success and failure. Closing a connection that never opened or is
            ' already closed does nothing.
            Comm.Dispose()
            Conn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Confirms the order through usp_PotvrdiNalogSS, using the same open, transaction, execute and
    ''' commit sequence as StornirajNalogSS.
    ''' </summary>
    Public Sub PotvrdiNalogSS(ByVal BrojNaloga As System.String)
        Dim Conn As New SqlConnection(GeneralFunctions.ConnString)
        Dim Comm As New SqlCommand
        Dim Transakcija As SqlTransaction

        Comm.CommandType = CommandType.StoredProcedure
        Comm.CommandText = "usp_PotvrdiNalogSS"

        Try
            Conn.Open()
            Comm.Connection = Conn
            Transakcija = Conn.BeginTransaction

            Comm.Parameters.Clear()
            Comm.Parameters.Add("@BrojNaloga", SqlDbType.VarChar).Value = BrojNaloga

            Comm.Transaction = Transakcija
            Comm.ExecuteNonQuery()

            Transakcija.Commit()
        Catch Ex As Exception
            If Transakcija IsNot Nothing Then Transakcija.Rollback()
            Throw New Exception(Ex.Message)
        Finally
            Comm.Dispose()
            Conn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' No CommandType is set, so the inline UPDATE runs as Text. If no row matches BrojNaloga, zero
    ''' rows are affected, no error is raised and the empty transaction still commits.
    ''' </summary>
    Public Sub OznaciPregledanNalogSS(ByVal BrojNaloga As String)
        Dim Conn As New SqlConnection(GeneralFunctions.ConnString)
        Dim Comm As New SqlCommand
        Dim Transakcija As SqlTransaction

        Comm.CommandText = "UPDATE NalogSS SET AzuriranERP=0 WHERE BrojNaloga=@BrojNaloga"

        Try
            Conn.Open()
            Comm.Connection = Conn
            Transakcija = Conn.BeginTransaction

            Comm.Parameters.Clear()
            Comm.Parameters.Add("@BrojNaloga", SqlDbType.VarChar).Value = BrojNaloga

            Comm.Transaction = Transakcija
            Comm.ExecuteNonQuery()

            Transakcija.Commit()
        Catch Ex As Exception
            If Transakcija IsNot Nothing Then Transakcija.Rollback()
            Throw New Exception(Ex.Message)
        Finally
            Comm.Dispose()
            Conn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Writes StatusNaloga = 2 straight into NalogSS instead of calling usp_StornirajNalogSS.
    ''' </summary>
    Public Sub StornirajNalogSSERP(ByVal BrojNaloga As String)
        Dim Conn As New SqlConnection(GeneralFunctions.ConnString)
        Dim Comm As New SqlCommand
        Dim Transakcija As SqlTransaction

        Comm.CommandText = "UPDATE NalogSS SET StatusNaloga = 2 WHERE BrojNaloga=@BrojNaloga"

        Try
            Conn.Open()
            Comm.Connection = Conn
            Transakcija = Conn.BeginTransaction

            Comm.Parameters.Clear()
            Comm.Parameters.Add("@BrojNaloga", SqlDbType.VarChar).Value = BrojNaloga

            Comm.Transaction = Transakcija
            Comm.ExecuteNonQuery()

            Transakcija.Commit()
        Catch Ex As Exception
            If Transakcija IsNot Nothing Then Transakcija.Rollback()
            Throw New Exception(Ex.Message)
        Finally
            Comm.Dispose()
            Conn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Writes StatusNaloga = 1 straight into NalogSS instead of calling usp_PotvrdiNalogSS.
    ''' </summary>
    Public Sub PotvrdiNalogSSERP(ByVal BrojNaloga As String)
        Dim Conn As New SqlConnection(GeneralFunctions.ConnString)
        Dim Comm As New SqlCommand
        Dim Transakcija As SqlTransaction

        Comm.CommandText = "UPDATE NalogSS SET StatusNaloga = 1 WHERE BrojNaloga=@BrojNaloga"

        Try
            Conn.Open()
            Comm.Connection = Conn
            Transakcija = Conn.BeginTransaction

            Comm.Parameters.Clear()
            Comm.Parameters.Add("@BrojNaloga", SqlDbType.VarChar).Value = BrojNaloga

            Comm.Transaction = Transakcija
            Comm.ExecuteNonQuery()

            Transakcija.Commit()
        Catch Ex As Exception
            If Transakcija IsNot Nothing Then Transakcija.Rollback()
            Throw New Exception(Ex.Message)
        Finally
            Comm.Dispose()
            Conn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' The connection is never opened here. SqlDataAdapter.Fill opens a closed connection itself
    ''' and closes it again afterwards.
    ''' </summary>
    Public Function UcitajOrgJedinice() As DSOrgJed

        Dim Conn As New SqlConnection(GeneralFunctions.ConnString)
        Dim Comm As New SqlCommand
        Dim DA As New SqlDataAdapter
        Dim DS As New DSOrgJed

        Try
            Comm.Connection = Conn
            Comm.CommandText = "SELECT * FROM OrgJed"

            DA.SelectCommand = Comm
            DA.Fill(DS.OrgJed)

            ' Returns the typed dataset with only its OrgJed table filled, holding every row and
            ' column of OrgJed.
            Return DS
        Catch Ex As Exception
            Throw New Exception(Ex.Message)
        End Try

    End Function
End Class
