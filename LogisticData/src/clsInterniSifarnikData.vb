' Loads, saves and deletes entries of table InterniSifarnikRoba. UcitajInterniSifarnik reads all
' rows into a new DSInterniSifarnik. SnimiInterniSifarnik and ObrisiInterniSifarnik each run one
' stored procedure inside their own transaction on a fresh connection. The two writers take plain
' values rather than a data set.
Imports System.Data.SqlClient
Imports Logistic.General
Public Class clsInterniSifarnikData
    ''' <summary>
    ''' Reads every row with no filter; an empty table gives an empty data set, not Nothing.
    ''' </summary>
    Public Function UcitajInterniSifarnik() As DSInterniSifarnik
        Dim ConnTrans As SqlConnection = New SqlConnection(GeneralFunctions.ConnString)
        Dim sqlComm As SqlCommand = New SqlCommand
        Dim sqlDA As SqlDataAdapter = New SqlDataAdapter
        Dim DsIS As New DSInterniSifarnik
        Try
            sqlComm.Connection = ConnTrans
            sqlComm.CommandText = "SELECT * FROM InterniSifarnikRoba"
            sqlDA.SelectCommand = sqlComm
            sqlDA.Fill(DsIS.InterniSifarnikRoba)
            Return DsIS
        Catch SQLex As Exception
            Throw New Exception(SQLex.Message, SQLex.InnerException)
        Finally
            ConnTrans.Close()
        End Try
    End Function
    ''' <summary>
    ''' Sends the five values to usp_SnimiInterniSifarnik in one transaction. No key or other value
    ''' comes back, so a caller has to reload to see what the procedure stored.
    ''' </summary>
    Public Sub SnimiInterniSifarnik(ByVal TarifnaOznaka As String, ByVal Naimenovanje As String, ByVal TrgNaziv As String, ByVal ISID As Integer, ByVal Grupa As String)
        Dim ConnTrans As SqlConnection = New SqlConnection(GeneralFunctions.ConnString)
        Dim sqlComm As SqlCommand = New SqlCommand
        ConnTrans.Open()
        Dim sqlTR As SqlTransaction = ConnTrans.BeginTransaction
        sqlComm.Connection = ConnTrans
        sqlComm.Transaction = sqlTR
        Try

            sqlComm.CommandType = CommandType.StoredProcedure
            sqlComm.CommandText = "usp_SnimiInterniSifarnik"
            sqlComm.Parameters.Clear()
            ' The two text values go as NText, and the Integer ISID is widened to BigInt for the
            ' procedure.
            sqlComm.Parameters.Add("@TarifnaOznaka", SqlDbType.VarChar).Value = TarifnaOznaka
            sqlComm.Parameters.Add("@Naimenovanje", SqlDbType.NText).Value = Naimenovanje
            sqlComm.Parameters.Add("@TrgovackiNaziv", SqlDbType.NText).Value = TrgNaziv
            sqlComm.Parameters.Add("@ISID", SqlDbType.BigInt).Value = ISID
            sqlComm.Parameters.Add("@Grupa", SqlDbType.NVarChar).Value = Grupa
            sqlComm.ExecuteNonQuery()
            sqlTR.Commit()

        Catch SQLex As Exception
            ' The connection was opened and the transaction begun before the Try, so a failure in
            ' either of those steps never reaches this Rollback.
            sqlTR.Rollback()
            Throw New Exception(SQLex.Message)
        Finally
            ConnTrans.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Deletes the entry with this ISID through usp_ObrisiInterniSifarnik, using the same one-call
    ''' transaction pattern as the save.
    ''' </summary>
    Public Sub ObrisiInterniSifarnik(ByVal ISID As Integer)
        Dim ConnTrans As SqlConnection = New SqlConnection(GeneralFunctions.ConnString)
        Dim sqlComm As SqlCommand = New SqlCommand
        ConnTrans.Open()
        Dim sqlTR As SqlTransaction = ConnTrans.BeginTransaction
        sqlComm.Connection = ConnTrans
        sqlComm.Transaction = sqlTR
        Try
            sqlComm.CommandType = CommandType.StoredProcedure
            sqlComm.CommandText = "usp_ObrisiInterniSifarnik"
            sqlComm.Parameters.Clear()
            sqlComm.Parameters.Add("@ISID", SqlDbType.BigInt).Value = ISID
            sqlComm.ExecuteNonQuery()
            sqlTR.Commit()
        Catch SQLex As Exception
            sqlTR.Rollback()
            Throw New Exception(SQLex.Message)
        Finally
            ConnTrans.Close()
        End Try
    End Sub
End Class
