' Loads and saves SpisakPosiljke documents, where one document number owns several rows told apart
' by RedniBroj. UcitajSpisakPosiljke fills a DSSpisakPosiljke for one number. SnimiSpisakPosiljke
' removes surplus rows and saves each item of a collection through usp_SnimiSpisakPosiljke in one
' transaction. ObrisiSpisakPosiljke deletes a document through usp_ObrisiSpisakPosiljke and
' returns the Izmena value the procedure hands back, and UcitajBrojSPZaDeklaraciju finds the
' number stored against a declaration. Each method builds and closes its own connection.
Imports System.Data.SqlClient
Imports Logistic.General
Imports Logistic.Documents

Public Class clsSpisakPosiljkeData


    ''' <summary>
    ''' Fill opens and closes the connection itself; a number with no rows yields an empty
    ''' SpisakPosiljke table rather than an error.
    ''' </summary>
    Public Function UcitajSpisakPosiljke(ByVal BrojDokumenta As String) As DSSpisakPosiljke
        Dim conn As New SqlConnection(ConnString)
        Dim comm As New SqlCommand
        Dim adp As New SqlDataAdapter
        Dim ds As New DSSpisakPosiljke

        comm.Connection = conn

        Try
            comm.CommandText = "SELECT * FROM SpisakPosiljke WHERE BrojDokumenta = @BrojDokumenta"
            comm.Parameters.Clear()
            comm.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDokumenta
            adp.SelectCommand = comm
            adp.Fill(ds.SpisakPosiljke)

            Return ds
        Catch ex As System.Exception
            Throw New System.Exception(ex.Message, ex.InnerException)
        Finally
            conn.Close()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' The collection must hold at least one item, because the delete takes its document number
    ''' from the first one; every item is expected to belong to that same document.
    ''' </summary>
    Public Sub SnimiSpisakPosiljke(ByVal ListaSpisakPosiljke As SpisakPosiljkeCollection)
        Dim conn As New SqlConnection(ConnString)
        Dim comm As New SqlCommand
        Dim param As SqlParameter
        Dim tran As SqlTransaction
        Try
            conn.Open()
            comm.Connection = conn

            tran = conn.BeginTransaction()

            comm.Transaction = tran
            comm.CommandType = CommandType.Text
            ' Keeps rows 1 to Count: for a list of 2 items, stored rows with RedniBroj 3 and above
            ' are removed before the items are written.
            comm.CommandText = "DELETE SpisakPosiljke WHERE BrojDokumenta=@BrojDokumenta AND RedniBroj>@RedniBroj"
            comm.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = ListaSpisakPosiljke.Count
            comm.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = ListaSpisakPosiljke(0).BrojDokumenta
            comm.ExecuteNonQuery()

            ' From here on, the command runs the stored procedure, and the transaction set above
            ' stays on it for every item.
            comm.CommandType = CommandType.StoredProcedure
            comm.CommandText = "usp_SnimiSpisakPosiljke"

            For Each objSpisakPosiljke As clsSpisakPosiljke In ListaSpisakPosiljke
                ' Clearing for each item drops the delete's parameters and the previous item's
                ' values before new ones are added.
                comm.Parameters.Clear()
                ' InputOutput so the procedure can return a document number for an item that has
                ' none.
                param = comm.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar, 14)
                param.Direction = ParameterDirection.InputOutput
                param.Value = objSpisakPosiljke.BrojDokumenta
                comm.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = objSpisakPosiljke.RedniBroj
                comm.Parameters.Add("@BrojOriginalDokumenta", SqlDbType.NVarChar).Value = objSpisakPosiljke.BrojOriginalDokumenta
                comm.Parameters.Add("@OrgJedID", SqlDbType.NVarChar).Value = objSpisakPosiljke.OrgJedID
                comm.Parameters.Add("@KorisnikID", SqlDbType.NVarChar).Value = objSpisakPosiljke.KorisnikID
                comm.Parameters.Add("@Pozicija", SqlDbType.NVarChar).Value = objSpisakPosiljke.Pozicija
                comm.Parameters.Add("@Opis", SqlDbType.NVarChar).Value = objSpisakPosiljke.Opis
                comm.Parameters.Add("@VrstaDokumentaID", SqlDbType.Int).Value = objSpisakPosiljke.VrstaDokumentaID
                comm.Parameters.Add("@TipDokumenta", SqlDbType.Int).Value = objSpisakPosiljke.TipDokumenta
                comm.Parameters.Add("@Datum", SqlDbType.DateTime).Value = objSpisakPosiljke.Datum
                comm.Parameters.Add("@Datum2", SqlDbType.DateTime).Value = DateTime.Now
                comm.Parameters.Add("@Postupak", SqlDbType.Int).Value = objSpisakPosiljke.Postupak

                'TABELA
                comm.Parameters.Add("@RUB1P1", SqlDbType.NVarChar).Value = objSpisakPosiljke.RUB1P1
                comm.Parameters.Add("@RUB1P2", SqlDbType.NVarChar).Value = objSpisakPosiljke.RUB1P2
                comm.Parameters.Add("@RUB1P3", SqlDbType.NVarChar).Value = objSpisakPosiljke.RUB1P3
                comm.Parameters.Add("@RUB1P4", SqlDbType.NVarChar).Value = objSpisakPosiljke.RUB1P4
                comm.Parameters.Add("@RUB1P5", SqlDbType.NVarChar).Value = objSpisakPosiljke.RUB1P5
                comm.Parameters.Add("@RUB1P6", SqlDbType.NVarChar).Value = objSpisakPosiljke.RUB1P6
                comm.Parameters.Add("@RUB1P7", SqlDbType.NVarChar).Value = objSpisakPosiljke.RUB1P7
                comm.Parameters.Add("@RUB2P1", SqlDbType.NVarChar).Value = objSpisakPosiljke.RUB2P1
                comm.Parameters.Add("@RUB3P1", SqlDbType.NVarChar).Value = objSpisakPosiljke.RUB3P1
                comm.Parameters.Add("@RUB4P1", SqlDbType.NVarChar).Value = objSpisakPosiljke.RUB4P1
                comm.Parameters.Add("@RUB5P1", SqlDbType.NVarChar).Value = objSpisakPosiljke.RUB5P1
                comm.Parameters.Add("@RUB6P1", SqlDbType.NVarChar).Value = objSpisakPosiljke.RUB6P1
                comm.Parameters.Add("@RUB7P1", SqlDbType.NVarChar).Value = objSpisakPosiljke.RUB7P1
                comm.Parameters.Add("@RUB7P2", SqlDbType.NVarChar).Value = objSpisakPosiljke.RUB7P2
                comm.Parameters.Add("@RUB7P3", SqlDbType.NVarChar).Value = objSpisakPosiljke.RUB7P3

                comm.Transaction = tran
                comm.ExecuteNonQuery()

                ' param still points at this item's @BrojDokumenta, so only an item saved without
                ' a number takes the one the procedure returned.
                If objSpisakPosiljke.BrojDokumenta = "" Then
                    objSpisakPosiljke.BrojDokumenta = param.Value
                End If

            Next
            tran.Commit()
        Catch ex As System.Exception
            ' Any failure undoes the delete and all item saves together; the rethrown Exception
            ' carries only the message.
            If tran IsNot Nothing Then tran.Rollback()
            Throw New System.Exception(ex.Message)
        Finally
            conn.Close()
        End Try
    End Sub

    Public Function UcitajBrojSPZaDeklaraciju(ByVal BrojDeklaracije As String) As String
        Dim conn As New SqlConnection(ConnString)
        Dim comm As New SqlCommand
        Dim retVal As String = ""

        comm.Connection = conn

        Try
            comm.CommandText = "SELECT BrojDokumenta FROM SpisakPosiljke WHERE BrojOriginalDokumenta = @BrojDokumenta"
            comm.Parameters.Clear()
            comm.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDeklaracije
            conn.Open()
            retVal = comm.ExecuteScalar()
            Return retVal
        Catch ex As System.Exception
            Throw New System.Exception(ex.Message, ex.InnerException)
        Finally
            conn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes one document within its own transaction. The caller's Izmena row version is passed
    ''' in, and the value the procedure leaves in that parameter is returned.
    ''' </summary>
    Public Function ObrisiSpisakPosiljke(ByVal BrojDokumenta As String, ByVal Izmena() As Byte) As Byte()
        Dim conn As New SqlConnection(ConnString)
        Dim comm As New SqlCommand
        Dim tran As SqlTransaction
        Dim param As SqlParameter
        comm.CommandType = CommandType.StoredProcedure
        comm.CommandText = "usp_ObrisiSpisakPosiljke"

        Try
            conn.Open()
            comm.Connection = conn
            tran = conn.BeginTransaction()
            comm.Parameters.Clear()
            comm.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDokumenta
            param = New SqlParameter("@Izmena", SqlDbType.Timestamp)
            param.Direction = ParameterDirection.InputOutput
            param.Value = Izmena
            comm.Parameters.Add(param)
            comm.Transaction = tran
            comm.ExecuteNonQuery()
            tran.Commit()
            ' The output is read only after Commit succeeds, so a failed delete returns no value
            ' and throws instead.
            Izmena = param.Value
            Return Izmena
        Catch ex As System.Exception
            If tran IsNot Nothing Then tran.Rollback()
            Throw New System.Exception(ex.Message)
        Finally
            conn.Close()
        End Try
    End Function

End Class
