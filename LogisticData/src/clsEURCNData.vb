' Reads and writes rows of the EURCN table through ADO.NET, opening a new SqlConnection from
' GeneralFunctions.ConnString for each call. UcitajEURCN loads a document into a DSEURCN dataset
' by its number. SnimiEURCN saves a clsEURCN through the usp_SnimiEURCN procedure and copies the
' assigned number and row version back onto the object. UcitajBrojEURCNZaDeklaraciju finds the
' document number whose BrojOriginalDokumenta matches a given value. Each method closes its
' connection in Finally, so the methods share no state and can be called in any order.
Imports System.Data.SqlClient
Imports Logistic.Documents
Imports Logistic.General
Public Class clsEURCNData

    ''' <summary>
    ''' Returns a DSEURCN whose EURCN table holds every row with the given BrojDokumenta. If nothing
    ''' matches, the table is empty and the dataset is still returned.
    ''' </summary>
    Public Function UcitajEURCN(ByVal BrojDokumenta As String) As DSEURCN
        Dim cn As New SqlConnection(GeneralFunctions.ConnString)
        Dim cmd As New SqlCommand
        Dim da As New SqlDataAdapter
        Dim dsEURCN As New DSEURCN

        cmd.Connection = cn
        Try
            cmd.CommandText = "SELECT * FROM EURCN WHERE BrojDokumenta = @BrojDokumenta"
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDokumenta
            da.SelectCommand = cmd
            ' The connection is never opened here because SqlDataAdapter.Fill opens a closed
            ' connection itself and closes it again afterwards.
            da.Fill(dsEURCN.EURCN)
            Return dsEURCN
        Catch ex As Exception
            ' The caller gets a new exception with the original message, and the original's inner
            ' exception becomes the new inner exception.
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            cn.Close()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Inserts or updates one document through usp_SnimiEURCN inside a local transaction. On
    ''' success it writes the final document number and the new row version back into objEURCN, so
    ''' the caller should keep that object for later saves.
    ''' </summary>
    Public Sub SnimiEURCN(ByVal objEURCN As clsEURCN)
        Dim cn As New SqlConnection(GeneralFunctions.ConnString)
        Dim cmd As New SqlCommand
        Dim par As SqlParameter
        Dim tr As SqlTransaction

        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "usp_SnimiEURCN"

        Try
            cn.Open()
            cmd.Connection = cn
            ' From here until the Catch, tr is set. If Open fails, tr is still Nothing and the
            ' Catch skips the rollback.
            tr = cn.BeginTransaction

            cmd.Parameters.Clear()
            ' The parameter is InputOutput with a size of 14 so the procedure can return the
            ' number it assigns. A longer returned value would be cut to 14 characters.
            par = cmd.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar, 14)
            par.Direction = ParameterDirection.InputOutput
            par.Value = objEURCN.BrojDokumenta
            cmd.Parameters.Add("@BrojOriginalDokumenta", SqlDbType.NVarChar).Value = objEURCN.BrojOriginalDokumenta
            cmd.Parameters.Add("@OrgJedID", SqlDbType.NVarChar).Value = objEURCN.OrgJedID
            cmd.Parameters.Add("@KorisnikID", SqlDbType.NVarChar).Value = objEURCN.KorisnikID
            cmd.Parameters.Add("@Pozicija", SqlDbType.NVarChar).Value = objEURCN.Pozicija
            cmd.Parameters.Add("@Opis", SqlDbType.NVarChar).Value = objEURCN.Opis
            cmd.Parameters.Add("@VrstaDokumentaID", SqlDbType.Int).Value = objEURCN.VrstaDokumentaID
            cmd.Parameters.Add("@TipDokumenta", SqlDbType.Int).Value = objEURCN.TipDokumenta
            cmd.Parameters.Add("@Datum", SqlDbType.DateTime).Value = objEURCN.Datum
            ' Datum2 is always stamped with the client machine's current time and does not come
            ' from the object.
            cmd.Parameters.Add("@Datum2", SqlDbType.DateTime).Value = Date.Now
            cmd.Parameters.Add("@Postupak", SqlDbType.Int).Value = objEURCN.Postupak
            cmd.Parameters.Add("@Napomena", SqlDbType.NVarChar).Value = objEURCN.Napomena

            ' Izmena is a SQL Server timestamp (rowversion) passed in and read back. The object's
            ' current version goes to the procedure, and the version it returns replaces the old
            ' one after the save.
            Dim param As New SqlParameter("@Izmena", SqlDbType.Timestamp)
            param.Direction = ParameterDirection.InputOutput
            param.Value = objEURCN.Izmena
            cmd.Parameters.Add(param)

            cmd.Parameters.Add("@RUB0P1", SqlDbType.NVarChar).Value = objEURCN.RUB0P1
            cmd.Parameters.Add("@RUB0P2", SqlDbType.NVarChar).Value = objEURCN.RUB0P2
            cmd.Parameters.Add("@RUB1P1", SqlDbType.NVarChar).Value = objEURCN.RUB1P1
            cmd.Parameters.Add("@RUB1P2", SqlDbType.NVarChar).Value = objEURCN.RUB1P2
            cmd.Parameters.Add("@RUB1P3", SqlDbType.NVarChar).Value = objEURCN.RUB1P3
            cmd.Parameters.Add("@RUB1P4", SqlDbType.NVarChar).Value = objEURCN.RUB1P4
            cmd.Parameters.Add("@RUB2P1", SqlDbType.NVarChar).Value = objEURCN.RUB2P1
            cmd.Parameters.Add("@RUB2P2", SqlDbType.NVarChar).Value = objEURCN.RUB2P2
            cmd.Parameters.Add("@RUB2P3", SqlDbType.NVarChar).Value = objEURCN.RUB2P3
            cmd.Parameters.Add("@RUB2P4", SqlDbType.NVarChar).Value = objEURCN.RUB2P4
            cmd.Parameters.Add("@RUB3P1", SqlDbType.NVarChar).Value = objEURCN.RUB3P1
            cmd.Parameters.Add("@RUB3P2", SqlDbType.NVarChar).Value = objEURCN.RUB3P2
            cmd.Parameters.Add("@RUB3P3", SqlDbType.NVarChar).Value = objEURCN.RUB3P3
            cmd.Parameters.Add("@RUB3P4", SqlDbType.NVarChar).Value = objEURCN.RUB3P4
            cmd.Parameters.Add("@RUB3P5", SqlDbType.NVarChar).Value = objEURCN.RUB3P5
            cmd.Parameters.Add("@RUB3P11", SqlDbType.NVarChar).Value = objEURCN.RUB3P11
            cmd.Parameters.Add("@RUB3P12", SqlDbType.NVarChar).Value = objEURCN.RUB3P12
            cmd.Parameters.Add("@RUB3P13", SqlDbType.NVarChar).Value = objEURCN.RUB3P13
            cmd.Parameters.Add("@RUB3P14", SqlDbType.NVarChar).Value = objEURCN.RUB3P14
            cmd.Parameters.Add("@RUB3P15", SqlDbType.NVarChar).Value = objEURCN.RUB3P15
            cmd.Parameters.Add("@RUB4P1", SqlDbType.NVarChar).Value = objEURCN.RUB4P1
            cmd.Parameters.Add("@RUB4P2", SqlDbType.NVarChar).Value = objEURCN.RUB4P2
            cmd.Parameters.Add("@RUB4P3", SqlDbType.NVarChar).Value = objEURCN.RUB4P3
            cmd.Parameters.Add("@RUB4P4", SqlDbType.NVarChar).Value = objEURCN.RUB4P4
            cmd.Parameters.Add("@RUB4P5", SqlDbType.NVarChar).Value = objEURCN.RUB4P5
            cmd.Parameters.Add("@RUB4P6", SqlDbType.NVarChar).Value = objEURCN.RUB4P6
            cmd.Parameters.Add("@RUB5P1", SqlDbType.NVarChar).Value = objEURCN.RUB5P1
            cmd.Parameters.Add("@RUB5P2", SqlDbType.NVarChar).Value = objEURCN.RUB5P2
            cmd.Parameters.Add("@RUB5P3", SqlDbType.NVarChar).Value = objEURCN.RUB5P3
            cmd.Parameters.Add("@RUB5P4", SqlDbType.NVarChar).Value = objEURCN.RUB5P4
            cmd.Parameters.Add("@RUB5P5", SqlDbType.NVarChar).Value = objEURCN.RUB5P5
            cmd.Parameters.Add("@RUB5P6", SqlDbType.NVarChar).Value = objEURCN.RUB5P6
            cmd.Parameters.Add("@RUB6P1", SqlDbType.NVarChar).Value = objEURCN.RUB6P1
            cmd.Parameters.Add("@RUB7P1", SqlDbType.NVarChar).Value = objEURCN.RUB7P1
            cmd.Parameters.Add("@RUB8P1", SqlDbType.NVarChar).Value = objEURCN.RUB8P1
            cmd.Parameters.Add("@RUB9P1", SqlDbType.NVarChar).Value = objEURCN.RUB9P1
            cmd.Parameters.Add("@RUB10P1", SqlDbType.NVarChar).Value = objEURCN.RUB10P1
            cmd.Parameters.Add("@RUB11P1", SqlDbType.NVarChar).Value = objEURCN.RUB11P1
            cmd.Parameters.Add("@RUB12P1", SqlDbType.NVarChar).Value = objEURCN.RUB12P1
            cmd.Parameters.Add("@RUB13P1", SqlDbType.NVarChar).Value = objEURCN.RUB13P1
            cmd.Parameters.Add("@RUB13P2", SqlDbType.NVarChar).Value = objEURCN.RUB13P2
            cmd.Parameters.Add("@RUB13P3", SqlDbType.NVarChar).Value = objEURCN.RUB13P3
            cmd.Parameters.Add("@RUB13P4", SqlDbType.NVarChar).Value = objEURCN.RUB13P4
            cmd.Parameters.Add("@RUB13P5", SqlDbType.NVarChar).Value = objEURCN.RUB13P5
            cmd.Parameters.Add("@RUB14P1", SqlDbType.NVarChar).Value = objEURCN.RUB14P1
            cmd.Parameters.Add("@RUB14P2", SqlDbType.NVarChar).Value = objEURCN.RUB14P2
            cmd.Parameters.Add("@RUB14P3", SqlDbType.NVarChar).Value = objEURCN.RUB14P3
            cmd.Parameters.Add("@RUB14P4", SqlDbType.NVarChar).Value = objEURCN.RUB14P4
            cmd.Parameters.Add("@RUB14P5", SqlDbType.NVarChar).Value = objEURCN.RUB14P5
            cmd.Parameters.Add("@RUB14P6", SqlDbType.NVarChar).Value = objEURCN.RUB14P6
            cmd.Parameters.Add("@RUB14P7", SqlDbType.NVarChar).Value = objEURCN.RUB14P7


            ' SqlCommand refuses to run on a connection with a pending local transaction unless
            ' that transaction is assigned to it. This line must stay before ExecuteNonQuery.
            cmd.Transaction = tr
            cmd.ExecuteNonQuery()
            tr.Commit()

            ' The generated number is only taken when the object had none. In VB, Nothing = "" is
            ' True, so an unset number also picks it up. An existing number is kept as it was.
            If objEURCN.BrojDokumenta = "" Then
                objEURCN.BrojDokumenta = cmd.Parameters("@BrojDokumenta").Value
            End If
            ' Refreshing Izmena lets the next SnimiEURCN call on the same object send the row
            ' version that was just stored.
            objEURCN.Izmena = param.Value

        Catch ex As Exception
            ' The transaction is rolled back on any failure, including a failed Commit. The
            ' rethrown exception keeps only the message, not the original exception or its stack.
            If tr IsNot Nothing Then
                tr.Rollback()
            End If
            Throw New Exception(ex.Message)
        Finally
            cmd.Dispose()
            cn.Close()
        End Try

    End Sub

    Public Function UcitajBrojEURCNZaDeklaraciju(ByVal BrojDeklaracije As String) As String
        Dim cn As New SqlConnection(GeneralFunctions.ConnString)
        Dim cmd As New SqlCommand
        Dim BrojEURCN As String = ""

        cmd.Connection = cn
        Try
            cmd.CommandText = "SELECT BrojDokumenta FROM EURCN WHERE BrojOriginalDokumenta = @BrojDokumenta"
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDeklaracije
            cn.Open()
            ' ExecuteScalar gives the first column of the first row. If several rows match, the
            ' first one returned wins. If no row matches, it returns Nothing, which the method
            ' passes on to the caller.
            BrojEURCN = cmd.ExecuteScalar()
            Return BrojEURCN
        Catch ex As Exception
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            cn.Close()
        End Try
    End Function

End Class
