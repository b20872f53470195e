' Loads, saves and deletes rows of table Garancija. UcitajGarancije fills a new DSGarancije with
' every row. SnimiGaranciju sends each added or modified row of such a data set to
' usp_SnimiGaranciju, and ObrisiGaranciju removes one row by key through usp_ObrisiGaranciju. Each
' write opens its own connection and transaction and commits only after all of its calls have
' succeeded.
Imports System.Data.SqlClient
Imports Logistic.General
Public Class clsGarancijeData
#Region "Garancije"
    ''' <summary>
    ''' Reads the whole table with no filter; Fill opens and closes the connection itself.
    ''' </summary>
    Public Function UcitajGarancije() As DSGarancije
        Dim ConnTrans As SqlConnection = New SqlConnection(GeneralFunctions.ConnString)
        Dim sqlComm As SqlCommand = New SqlCommand
        Dim sqlDA As SqlDataAdapter = New SqlDataAdapter
        Dim DSG As New DSGarancije
        Try
            sqlComm.Connection = ConnTrans
            sqlComm.CommandText = "SELECT * FROM Garancija"
            sqlDA.SelectCommand = sqlComm
            sqlDA.Fill(DSG.Garancija)
            Return DSG
        Catch SQLex As Exception
            Throw New Exception(SQLex.Message, SQLex.InnerException)
        Finally
            ConnTrans.Close()
        End Try
    End Function
    ''' <summary>
    ''' Unchanged and Deleted rows are skipped, so deletions go through ObrisiGaranciju, not through
    ''' this method. AcceptChanges is not called, so rows keep their RowState after the save. For
    ''' example, an Added row with GarancijaID 0, a Modified row with 5 and an Unchanged row lead to
    ''' two procedure calls and one dictionary entry; after Commit, the added row receives the key
    ''' the procedure returned.
    ''' </summary>
    Public Sub SnimiGaranciju(ByVal objDSGarancija As DSGarancije)
        Dim ConnTrans As SqlConnection = New SqlConnection(GeneralFunctions.ConnString)
        Dim sqlCom As SqlCommand = New SqlCommand
        Dim noviKljucevi As New Dictionary(Of DSGarancije.GarancijaRow, Integer)
        ' Open and BeginTransaction run before the Try, so if either fails, the exception leaves
        ' the method as it is and no Rollback is attempted.
        ConnTrans.Open()
        Dim sqlTR As SqlTransaction = ConnTrans.BeginTransaction
        sqlCom.Connection = ConnTrans
        sqlCom.Transaction = sqlTR
        Try
            sqlCom.CommandType = CommandType.StoredProcedure
            sqlCom.CommandText = "usp_SnimiGaranciju"
            For Each rowGarancija As DSGarancije.GarancijaRow In objDSGarancija.Garancija
                If rowGarancija.RowState = DataRowState.Modified Or rowGarancija.RowState = DataRowState.Added Then
                    ' The same command is reused for every row, so the previous row's parameters
                    ' must be removed before they are added again under the same names.
                    sqlCom.Parameters.Clear()

                    sqlCom.Parameters.Add("@TipGarancije", SqlDbType.Int).Value = rowGarancija.TipGarancije
                    sqlCom.Parameters.Add("@PIB", SqlDbType.NVarChar).Value = rowGarancija.PIB
                    sqlCom.Parameters.Add("@SifraCO", SqlDbType.NVarChar).Value = rowGarancija.SifraCO
                    sqlCom.Parameters.Add("@BrojGarancije", SqlDbType.NVarChar).Value = rowGarancija.BrojGarancije
                    sqlCom.Parameters.Add("@Godina", SqlDbType.NVarChar).Value = rowGarancija.Godina
                    sqlCom.Parameters.Add("@Opis", SqlDbType.NVarChar).Value = rowGarancija.Opis
                    sqlCom.Parameters.Add("@Svrha", SqlDbType.NVarChar).Value = rowGarancija.Svrha
                    ' GarancijaID goes in as the row's current key and comes back from the
                    ' procedure. Only a row whose key was 0 keeps the returned value.
                    Dim paramGarancijaID As SqlParameter = New SqlParameter("@GarancijaID", SqlDbType.Int)
                    paramGarancijaID.Direction = ParameterDirection.InputOutput
                    paramGarancijaID.Value = rowGarancija.GarancijaID
                    sqlCom.Parameters.Add(paramGarancijaID)
                    sqlCom.ExecuteNonQuery()
                    ' The key is written into the row only after Commit. If a later row fails and
                    ' the batch rolls back, new rows keep 0 and are inserted again on the next save.
                    If rowGarancija.GarancijaID = 0 Then noviKljucevi(rowGarancija) = paramGarancijaID.Value
                End If
            Next
            sqlTR.Commit()
            For Each novi In noviKljucevi
                novi.Key.GarancijaID = novi.Value
            Next
        Catch SQLex As Exception
            sqlTR.Rollback()
            Throw New Exception(SQLex.Message)
        Finally
            ConnTrans.Close()
        End Try
    End Sub
    Public Sub ObrisiGaranciju(ByVal GarancijaID As Integer)
        Dim ConnTrans As SqlConnection = New SqlConnection(GeneralFunctions.ConnString)
        Dim sqlCom As SqlCommand = New SqlCommand
        ConnTrans.Open()
        Dim sqlTR As SqlTransaction = ConnTrans.BeginTransaction
        sqlCom.Connection = ConnTrans
        sqlCom.Transaction = sqlTR
        Try
            sqlCom.CommandType = CommandType.StoredProcedure
            sqlCom.CommandText = "usp_ObrisiGaranciju"
            sqlCom.Parameters.Clear()
            sqlCom.Parameters.Add("@GarancijaID", SqlDbType.Int).Value = GarancijaID
            sqlCom.ExecuteNonQuery()
            sqlTR.Commit()
        Catch SQLex As Exception
            sqlTR.Rollback()
            Throw New Exception(SQLex.Message)
        Finally
            ConnTrans.Close()
        End Try
    End Sub
#End Region
End Class
