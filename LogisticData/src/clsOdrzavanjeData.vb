' Reads SQL Server's backup history to find when the configured database last finished a backup,
' and falls back to five years before now when no backup is recorded.
Imports System.Data.SqlClient

Public Class clsOdrzavanjeData
    Public Function VratiDatumPoslednjiBackup() As Date
        Dim objConnection As New SqlConnection(General.GeneralFunctions.ConnString)
        Dim objCommand As New SqlCommand
        Try

            objCommand.Connection = objConnection
            ' ISNULL keeps the scalar from being NULL, so CDate always receives a date.
            objCommand.CommandText = "SELECT ISNULL(max(backup_finish_date),DATEADD(year,-5,getdate())) FROM msdb.dbo.backupset WHERE database_name = @NazivBaze"

            objCommand.Parameters.Clear()
            objCommand.Parameters.Add("@NazivBaze", SqlDbType.NVarChar).Value = General.GeneralFunctions.NazivBaze

            objConnection.Open()

            Return CDate(objCommand.ExecuteScalar())
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            If objConnection IsNot Nothing Then objConnection.Close()
        End Try
    End Function
End Class
