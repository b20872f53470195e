' Reads and saves FBL documents through SQL Server. UcitajFBL loads the rows of table FBL that
' match one document number into a new DSFBL. SnimiFBL passes the fields of a clsFBL to the stored
' procedure usp_SnimiFBL inside a transaction. The two methods share no state: each builds its own
' connection from GeneralFunctions.ConnString and closes it before returning. After a successful
' save, the object holds the number and the Izmena bytes the procedure returned, so saving the
' same object again sends those values back.
Imports Logistic.Documents
Imports System.Data.SqlClient
Imports Logistic.General
Public Class clsFBLData

    ''' <summary>
    ''' Returns a DSFBL whose FBL table holds the rows whose BrojDokumenta equals the argument; no
    ''' match gives an empty table, not Nothing. The connection is never opened here, because Fill
    ''' opens a closed connection itself and closes it again afterwards.
    ''' </summary>
    Public Function UcitajFBL(ByVal BrojDokumenta As String) As DSFBL
        Dim conn As New SqlConnection(GeneralFunctions.ConnString)
        Dim cmd As New SqlCommand
        Dim da As New SqlDataAdapter
        Dim dsFBL As New DSFBL

        cmd.Connection = conn
        Try
            cmd.CommandText = "SELECT * FROM FBL WHERE BrojDokumenta = @BrojDokumenta"
            cmd.Parameters.Clear()
            ' Bound as VarChar with no size set, so SqlClient takes the size from the value passed
            ' in.
            cmd.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDokumenta
            da.SelectCommand = cmd
            da.Fill(dsFBL.FBL)
            Return dsFBL
        Catch ex As Exception
            ' Callers receive a new Exception with the original message and the original's
            ' InnerException, not the caught exception itself.
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            conn.Close()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Saves one clsFBL through usp_SnimiFBL in a single transaction, then copies the procedure's
    ''' output values back into the same object.
    ''' </summary>
    Public Sub SnimiFBL(ByVal objFBL As clsFBL)
        Dim conn As New SqlConnection(GeneralFunctions.ConnString)
        Dim cmd As New SqlCommand
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "usp_SnimiFBL"
        ' Stays Nothing until BeginTransaction succeeds, which is why the Catch tests it before
        ' rolling back: Open can fail first.
        Dim tr As SqlTransaction
        Try
            conn.Open()
            cmd.Connection = conn
            tr = conn.BeginTransaction
            cmd.Parameters.Clear()

            ' InputOutput with a size of 14. The object's current number goes in, and the
            ' procedure can hand a number back through the same parameter, which is read after
            ' Commit.
            Dim parBrojDokumenta As SqlParameter = cmd.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar, 14)
            parBrojDokumenta.Direction = ParameterDirection.InputOutput
            parBrojDokumenta.Value = objFBL.BrojDokumenta

            cmd.Parameters.Add("@BrojOriginalDokumenta", SqlDbType.NVarChar).Value = objFBL.BrojOriginalDokumenta
            cmd.Parameters.Add("@OrgJedID", SqlDbType.NVarChar).Value = objFBL.OrgJedID
            cmd.Parameters.Add("@KorisnikID", SqlDbType.NVarChar).Value = objFBL.KorisnikID
            cmd.Parameters.Add("@Pozicija", SqlDbType.NVarChar).Value = objFBL.Pozicija
            cmd.Parameters.Add("@Opis", SqlDbType.NVarChar).Value = objFBL.Opis
            cmd.Parameters.Add("@VrstaDokumentaID", SqlDbType.Int).Value = objFBL.VrstaDokumentaID
            cmd.Parameters.Add("@TipDokumenta", SqlDbType.Int).Value = objFBL.TipDokumenta
            cmd.Parameters.Add("@Datum", SqlDbType.DateTime).Value = objFBL.Datum
            ' Datum2 is not taken from the object. It is the local clock of the machine running
            ' this code at the moment of the save.
            cmd.Parameters.Add("@Datum2", SqlDbType.DateTime).Value = DateTime.Now
            cmd.Parameters.Add("@Postupak", SqlDbType.Int).Value = objFBL.Postupak
            cmd.Parameters.Add("@Napomena", SqlDbType.NVarChar).Value = objFBL.Napomena

            ' Each R…P… parameter takes the clsFBL property of the same name and is sent as
            ' NVarChar. A stored procedure call binds parameters by name, not by order, so every
            ' name here must match a parameter of usp_SnimiFBL, and a new field reaches the
            ' database only after a line for it is added.
            cmd.Parameters.Add("@R1P1", SqlDbType.NVarChar).Value = objFBL.R1P1
            cmd.Parameters.Add("@R1P2", SqlDbType.NVarChar).Value = objFBL.R1P2
            cmd.Parameters.Add("@R1P3", SqlDbType.NVarChar).Value = objFBL.R1P3
            cmd.Parameters.Add("@R1P4", SqlDbType.NVarChar).Value = objFBL.R1P4
            cmd.Parameters.Add("@R1P5", SqlDbType.NVarChar).Value = objFBL.R1P5

            cmd.Parameters.Add("@R2P1", SqlDbType.NVarChar).Value = objFBL.R2P1
            cmd.Parameters.Add("@R2P2", SqlDbType.NVarChar).Value = objFBL.R2P2
            cmd.Parameters.Add("@R2P3", SqlDbType.NVarChar).Value = objFBL.R2P3
            cmd.Parameters.Add("@R2P4", SqlDbType.NVarChar).Value = objFBL.R2P4
            cmd.Parameters.Add("@R2P5", SqlDbType.NVarChar).Value = objFBL.R2P5

            cmd.Parameters.Add("@R3P1", SqlDbType.NVarChar).Value = objFBL.R3P1
            cmd.Parameters.Add("@R3P2", SqlDbType.NVarChar).Value = objFBL.R3P2
            cmd.Parameters.Add("@R3P3", SqlDbType.NVarChar).Value = objFBL.R3P3
            cmd.Parameters.Add("@R3P4", SqlDbType.NVarChar).Value = objFBL.R3P4
            cmd.Parameters.Add("@R3P5", SqlDbType.NVarChar).Value = objFBL.R3P5

            cmd.Parameters.Add("@R4P1", SqlDbType.NVarChar).Value = objFBL.R4P1
            cmd.Parameters.Add("@R4P2", SqlDbType.NVarChar).Value = objFBL.R4P2
            cmd.Parameters.Add("@R4P3", SqlDbType.NVarChar).Value = objFBL.R4P3
            cmd.Parameters.Add("@R4P4", SqlDbType.NVarChar).Value = objFBL.R4P4
            cmd.Parameters.Add("@R4P5", SqlDbType.NVarChar).Value = objFBL.R4P5
            cmd.Parameters.Add("@R4P6", SqlDbType.NVarChar).Value = objFBL.R4P6
            cmd.Parameters.Add("@R4P7", SqlDbType.NVarChar).Value = objFBL.R4P7
            cmd.Parameters.Add("@R4P8", SqlDbType.NVarChar).Value = objFBL.R4P8
            cmd.Parameters.Add("@R4P9", SqlDbType.NVarChar).Value = objFBL.R4P9
            cmd.Parameters.Add("@R4P10", SqlDbType.NVarChar).Value = objFBL.R4P10
            cmd.Parameters.Add("@R4P11", SqlDbType.NVarChar).Value = objFBL.R4P11
            cmd.Parameters.Add("@R4P12", SqlDbType.NVarChar).Value = objFBL.R4P12
            cmd.Parameters.Add("@R4P13", SqlDbType.NVarChar).Value = objFBL.R4P13

            cmd.Parameters.Add("@R5P1", SqlDbType.NVarChar).Value = objFBL.R5P1
            cmd.Parameters.Add("@R6P1", SqlDbType.NVarChar).Value = objFBL.R6P1
            cmd.Parameters.Add("@R7P1", SqlDbType.NVarChar).Value = objFBL.R7P1
            cmd.Parameters.Add("@R8P1", SqlDbType.NVarChar).Value = objFBL.R8P1

            cmd.Parameters.Add("@R10P1", SqlDbType.NVarChar).Value = objFBL.R10P1
            cmd.Parameters.Add("@R10P2", SqlDbType.NVarChar).Value = objFBL.R10P2
            cmd.Parameters.Add("@R10P3", SqlDbType.NVarChar).Value = objFBL.R10P3
            cmd.Parameters.Add("@R10P4", SqlDbType.NVarChar).Value = objFBL.R10P4
            cmd.Parameters.Add("@R10P5", SqlDbType.NVarChar).Value = objFBL.R10P5
            cmd.Parameters.Add("@R10P6", SqlDbType.NVarChar).Value = objFBL.R10P6
            cmd.Parameters.Add("@R10P7", SqlDbType.NVarChar).Value = objFBL.R10P7
            cmd.Parameters.Add("@R10P8", SqlDbType.NVarChar).Value = objFBL.R10P8
            cmd.Parameters.Add("@R10P9", SqlDbType.NVarChar).Value = objFBL.R10P9
            cmd.Parameters.Add("@R10P10", SqlDbType.NVarChar).Value = objFBL.R10P10
            cmd.Parameters.Add("@R10P11", SqlDbType.NVarChar).Value = objFBL.R10P11
            cmd.Parameters.Add("@R10P12", SqlDbType.NVarChar).Value = objFBL.R10P12
            cmd.Parameters.Add("@R10P13", SqlDbType.NVarChar).Value = objFBL.R10P13
            cmd.Parameters.Add("@R10P14", SqlDbType.NVarChar).Value = objFBL.R10P14
            cmd.Parameters.Add("@R10P15", SqlDbType.NVarChar).Value = objFBL.R10P15
            cmd.Parameters.Add("@R10P16", SqlDbType.NVarChar).Value = objFBL.R10P16
            cmd.Parameters.Add("@R10P17", SqlDbType.NVarChar).Value = objFBL.R10P17
            cmd.Parameters.Add("@R10P18", SqlDbType.NVarChar).Value = objFBL.R10P18
            cmd.Parameters.Add("@R10P19", SqlDbType.NVarChar).Value = objFBL.R10P19
            cmd.Parameters.Add("@R10P20", SqlDbType.NVarChar).Value = objFBL.R10P20

            cmd.Parameters.Add("@R11P1", SqlDbType.NVarChar).Value = objFBL.R11P1
            cmd.Parameters.Add("@R11P2", SqlDbType.NVarChar).Value = objFBL.R11P2

            cmd.Parameters.Add("@R12P1", SqlDbType.NVarChar).Value = objFBL.R12P1

            cmd.Parameters.Add("@R13P1", SqlDbType.NVarChar).Value = objFBL.R13P1

            cmd.Parameters.Add("@R14P1", SqlDbType.NVarChar).Value = objFBL.R14P1

            cmd.Parameters.Add("@R15P1", SqlDbType.NVarChar).Value = objFBL.R15P1
            cmd.Parameters.Add("@R15P2", SqlDbType.NVarChar).Value = objFBL.R15P2

            cmd.Parameters.Add("@R16P1", SqlDbType.NVarChar).Value = objFBL.R16P1

            cmd.Parameters.Add("@R17P1", SqlDbType.NVarChar).Value = objFBL.R17P1
            cmd.Parameters.Add("@R17P2", SqlDbType.NVarChar).Value = objFBL.R17P2
            cmd.Parameters.Add("@R17P3", SqlDbType.NVarChar).Value = objFBL.R17P3

            cmd.Parameters.Add("@R18P1", SqlDbType.NVarChar).Value = objFBL.R18P1
            cmd.Parameters.Add("@R18P2", SqlDbType.NVarChar).Value = objFBL.R18P2
            cmd.Parameters.Add("@R18P3", SqlDbType.NVarChar).Value = objFBL.R18P3
            cmd.Parameters.Add("@R18P4", SqlDbType.NVarChar).Value = objFBL.R18P4
            cmd.Parameters.Add("@R18P5", SqlDbType.NVarChar).Value = objFBL.R18P5

            ' Izmena goes in from the object as SqlDbType.Timestamp, which SqlClient carries as a
            ' byte array. It is read back after the call, so the object holds whatever value the
            ' procedure leaves in it.
            Dim parIzmena As New SqlParameter("@Izmena", SqlDbType.Timestamp)
            parIzmena.Direction = ParameterDirection.InputOutput
            parIzmena.Value = objFBL.Izmena
            cmd.Parameters.Add(parIzmena)


            ' A command on a connection with an open local transaction must be given that
            ' transaction; otherwise ExecuteNonQuery throws before the procedure runs.
            cmd.Transaction = tr
            cmd.ExecuteNonQuery()
            tr.Commit()

            ' Only a new document takes the returned number; an existing number is never replaced.
            ' Both values are written only after Commit, so a failed save leaves the object as it
            ' was.
            If objFBL.BrojDokumenta = "" Then objFBL.BrojDokumenta = cmd.Parameters.Item("@BrojDokumenta").Value
            objFBL.Izmena = CType(parIzmena.Value, Byte())
        Catch Ex As Exception
            If tr IsNot Nothing Then tr.Rollback()
            ' The rethrown Exception carries only the message; the caught exception is not
            ' attached as its inner exception.
            Throw New Exception(Ex.Message)
        Finally
            ' Runs on success and on failure alike, so the connection is closed after either
            ' Commit or Rollback.
            cmd.Dispose()
            conn.Close()
        End Try
    End Sub
End Class
