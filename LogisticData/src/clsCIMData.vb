' Reads, saves and looks up rows of the CIM table in SQL Server, and no state is shared between
' calls because each method opens its own connection from General.GeneralFunctions.ConnString and
' closes it in a Finally block. UcitajCIM fills a typed DSCIM dataset by document number. SnimiCIM
' sends every field of a clsCIM to the usp_SnimiCIM stored procedure inside one transaction, then
' copies the returned document number and Izmena value back into the object.
' UcitajBrojCIMZaDeklaraciju finds the CIM number linked to another document's number. A caller
' saving a new record can leave BrojDokumenta empty and read the assigned number from the same
' object after the call.
Imports System.Data.SqlClient
Imports Logistic.Documents

''' <summary>
''' Holds no fields, so one instance can serve any number of calls, and its methods can be called in
''' any order.
''' </summary>
Public Class clsCIMData
    ''' <summary>
    ''' Returns a new DSCIM whose CIM table holds the rows matching BrojDokumenta. When nothing
    ''' matches, the table is empty but the dataset is still returned, never Nothing.
    ''' </summary>
    Public Function UcitajCIM(ByVal BrojDokumenta As String) As Logistic.General.DSCIM
        Dim con As New SqlConnection(General.GeneralFunctions.ConnString)
        Dim cmd As New SqlCommand
        Dim dap As New SqlDataAdapter()
        Dim ds As New General.DSCIM

        cmd.Connection = con
        Try
            cmd.CommandText = "SELECT * FROM CIM WHERE BrojDokumenta = @BrojDokumenta"
            cmd.Parameters.Clear()
            ' The VarChar parameter has no size, so ADO.NET sizes it from the value passed.
            cmd.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDokumenta

            dap.SelectCommand = cmd
            ' The connection is never opened here because SqlDataAdapter.Fill opens a closed
            ' connection itself and closes it again when done.
            dap.Fill(ds.CIM)

            Return ds
        Catch ex As Exception
            ' The caller receives a plain Exception with the original message. Only the original's
            ' InnerException is attached, not the caught exception itself.
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            ' Runs after the Return as well as after an error, so the connection is released on
            ' both paths.
            con.Close()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Saves one CIM record through a stored procedure and writes two output values back into
    ''' objCIM. The object is therefore changed by a successful call, and changed only when the
    ''' commit succeeds.
    ''' </summary>
    Public Sub SnimiCIM(ByVal objCIM As clsCIM)
        Dim con As New SqlConnection(General.GeneralFunctions.ConnString)
        Dim cmd As New SqlCommand
        cmd.CommandType = CommandType.StoredProcedure
        ' With CommandType.StoredProcedure, SqlClient binds parameters by name, so every name
        ' added below must exist in usp_SnimiCIM. An extra or misspelled name makes the call fail.
        cmd.CommandText = "usp_SnimiCIM"

        Dim objParam As SqlParameter
        Dim trans As SqlTransaction
        Try
            con.Open()
            cmd.Connection = con
            ' The transaction needs an open connection, so it is started only after Open. If Open
            ' throws, trans stays Nothing, which the Catch block checks for.
            trans = con.BeginTransaction()

            cmd.Parameters.Clear()
            ' InputOutput lets the procedure return a document number, and the declared size of 14
            ' caps the value read back at 14 characters.
            objParam = cmd.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar, 14)
            objParam.Direction = ParameterDirection.InputOutput
            objParam.Value = objCIM.BrojDokumenta
            cmd.Parameters.Add("@BrojOriginalDokumenta", SqlDbType.NVarChar).Value = objCIM.BrojOriginalDokumenta
            cmd.Parameters.Add("@OrgJedID", SqlDbType.NVarChar).Value = objCIM.OrgJedID
            cmd.Parameters.Add("@KorisnikID", SqlDbType.NVarChar).Value = objCIM.KorisnikID
            cmd.Parameters.Add("@Pozicija", SqlDbType.NVarChar).Value = objCIM.Pozicija
            cmd.Parameters.Add("@Opis", SqlDbType.NVarChar).Value = objCIM.Opis
            cmd.Parameters.Add("@VrstaDokumentaID", SqlDbType.Int).Value = objCIM.VrstaDokumentaID
            cmd.Parameters.Add("@TipDokumenta", SqlDbType.Int).Value = objCIM.TipDokumenta
            cmd.Parameters.Add("@Datum", SqlDbType.DateTime).Value = objCIM.Datum
            ' Datum2 is not read from objCIM; it always gets the client machine's local time at
            ' the moment of saving.
            cmd.Parameters.Add("@Datum2", SqlDbType.DateTime).Value = DateTime.Now
            cmd.Parameters.Add("@Postupak", SqlDbType.Int).Value = objCIM.Postupak

            cmd.Parameters.Add("@Napomena", SqlDbType.NVarChar).Value = objCIM.Napomena

            ' The Timestamp value goes in from objCIM.Izmena and is read back after execution, so
            ' the object holds whatever rowversion the procedure returns for the next save.
            Dim paramIzmena As New SqlParameter("@Izmena", SqlDbType.Timestamp)
            paramIzmena.Direction = ParameterDirection.InputOutput
            paramIzmena.Value = objCIM.Izmena
            cmd.Parameters.Add(paramIzmena)

            ' Each RUB field is passed as NVarChar with no declared size. The numbers skip values
            ' such as 19 and 31 to 49, and the parameters must match usp_SnimiCIM's list, because
            ' binding is by name.
            cmd.Parameters.Add("@RUB1P1", SqlDbType.NVarChar).Value = objCIM.RUB1P1
            cmd.Parameters.Add("@RUB1P2", SqlDbType.NVarChar).Value = objCIM.RUB1P2
            cmd.Parameters.Add("@RUB1P3", SqlDbType.NVarChar).Value = objCIM.RUB1P3
            cmd.Parameters.Add("@RUB1P4", SqlDbType.NVarChar).Value = objCIM.RUB1P4
            cmd.Parameters.Add("@RUB1P5", SqlDbType.NVarChar).Value = objCIM.RUB1P5
            cmd.Parameters.Add("@RUB1P6", SqlDbType.NVarChar).Value = objCIM.RUB1P6
            cmd.Parameters.Add("@RUB1P7", SqlDbType.NVarChar).Value = objCIM.RUB1P7
            cmd.Parameters.Add("@RUB1P8", SqlDbType.NVarChar).Value = objCIM.RUB1P8
            cmd.Parameters.Add("@RUB1P9", SqlDbType.NVarChar).Value = objCIM.RUB1P9
            cmd.Parameters.Add("@RUB2P1", SqlDbType.NVarChar).Value = objCIM.RUB2P1
            cmd.Parameters.Add("@RUB3P1", SqlDbType.NVarChar).Value = objCIM.RUB3P1
            cmd.Parameters.Add("@RUB4P1", SqlDbType.NVarChar).Value = objCIM.RUB4P1
            cmd.Parameters.Add("@RUB4P2", SqlDbType.NVarChar).Value = objCIM.RUB4P2
            cmd.Parameters.Add("@RUB4P3", SqlDbType.NVarChar).Value = objCIM.RUB4P3
            cmd.Parameters.Add("@RUB4P4", SqlDbType.NVarChar).Value = objCIM.RUB4P4
            cmd.Parameters.Add("@RUB4P5", SqlDbType.NVarChar).Value = objCIM.RUB4P5
            cmd.Parameters.Add("@RUB4P6", SqlDbType.NVarChar).Value = objCIM.RUB4P6
            cmd.Parameters.Add("@RUB4P7", SqlDbType.NVarChar).Value = objCIM.RUB4P7
            cmd.Parameters.Add("@RUB4P8", SqlDbType.NVarChar).Value = objCIM.RUB4P8
            cmd.Parameters.Add("@RUB4P9", SqlDbType.NVarChar).Value = objCIM.RUB4P9
            cmd.Parameters.Add("@RUB5P1", SqlDbType.NVarChar).Value = objCIM.RUB5P1
            cmd.Parameters.Add("@RUB6P1", SqlDbType.NVarChar).Value = objCIM.RUB6P1
            cmd.Parameters.Add("@RUB7P1", SqlDbType.NVarChar).Value = objCIM.RUB7P1
            cmd.Parameters.Add("@RUB8P1", SqlDbType.NVarChar).Value = objCIM.RUB8P1
            cmd.Parameters.Add("@RUB9P1", SqlDbType.NVarChar).Value = objCIM.RUB9P1
            cmd.Parameters.Add("@RUB10P1", SqlDbType.NVarChar).Value = objCIM.RUB10P1
            cmd.Parameters.Add("@RUB10P2", SqlDbType.NVarChar).Value = objCIM.RUB10P2
            cmd.Parameters.Add("@RUB10P3", SqlDbType.NVarChar).Value = objCIM.RUB10P3
            cmd.Parameters.Add("@RUB11P1", SqlDbType.NVarChar).Value = objCIM.RUB11P1
            cmd.Parameters.Add("@RUB12P1", SqlDbType.NVarChar).Value = objCIM.RUB12P1
            cmd.Parameters.Add("@RUB12P2", SqlDbType.NVarChar).Value = objCIM.RUB12P2
            cmd.Parameters.Add("@RUB12P3", SqlDbType.NVarChar).Value = objCIM.RUB12P3
            cmd.Parameters.Add("@RUB12P4", SqlDbType.NVarChar).Value = objCIM.RUB12P4
            cmd.Parameters.Add("@RUB12P5", SqlDbType.NVarChar).Value = objCIM.RUB12P5
            cmd.Parameters.Add("@RUB12P6", SqlDbType.NVarChar).Value = objCIM.RUB12P6
            cmd.Parameters.Add("@RUB12P7", SqlDbType.NVarChar).Value = objCIM.RUB12P7
            cmd.Parameters.Add("@RUB12P8", SqlDbType.NVarChar).Value = objCIM.RUB12P8
            cmd.Parameters.Add("@RUB13P1", SqlDbType.NVarChar).Value = objCIM.RUB13P1
            cmd.Parameters.Add("@RUB14P1", SqlDbType.NVarChar).Value = objCIM.RUB14P1
            cmd.Parameters.Add("@RUB14P2", SqlDbType.NVarChar).Value = objCIM.RUB14P2
            cmd.Parameters.Add("@RUB15P1", SqlDbType.NVarChar).Value = objCIM.RUB15P1
            cmd.Parameters.Add("@RUB16P1", SqlDbType.NVarChar).Value = objCIM.RUB16P1
            cmd.Parameters.Add("@RUB16P2", SqlDbType.NVarChar).Value = objCIM.RUB16P2
            cmd.Parameters.Add("@RUB16P3", SqlDbType.NVarChar).Value = objCIM.RUB16P3
            cmd.Parameters.Add("@RUB16P4", SqlDbType.NVarChar).Value = objCIM.RUB16P4
            cmd.Parameters.Add("@RUB16P5", SqlDbType.NVarChar).Value = objCIM.RUB16P5
            cmd.Parameters.Add("@RUB16P6", SqlDbType.NVarChar).Value = objCIM.RUB16P6
            cmd.Parameters.Add("@RUB16P7", SqlDbType.NVarChar).Value = objCIM.RUB16P7
            cmd.Parameters.Add("@RUB17P1", SqlDbType.NVarChar).Value = objCIM.RUB17P1
            cmd.Parameters.Add("@RUB18P1", SqlDbType.NVarChar).Value = objCIM.RUB18P1
            cmd.Parameters.Add("@RUB20P1", SqlDbType.NVarChar).Value = objCIM.RUB20P1
            cmd.Parameters.Add("@RUB20P2", SqlDbType.NVarChar).Value = objCIM.RUB20P2
            cmd.Parameters.Add("@RUB20P3", SqlDbType.NVarChar).Value = objCIM.RUB20P3
            cmd.Parameters.Add("@RUB20P4", SqlDbType.NVarChar).Value = objCIM.RUB20P4
            cmd.Parameters.Add("@RUB20P5", SqlDbType.NVarChar).Value = objCIM.RUB20P5
            cmd.Parameters.Add("@RUB20P6", SqlDbType.NVarChar).Value = objCIM.RUB20P6
            cmd.Parameters.Add("@RUB20P7", SqlDbType.NVarChar).Value = objCIM.RUB20P7
            cmd.Parameters.Add("@RUB20P8", SqlDbType.NVarChar).Value = objCIM.RUB20P8
            cmd.Parameters.Add("@RUB21P1", SqlDbType.NVarChar).Value = objCIM.RUB21P1
            cmd.Parameters.Add("@RUB22P1", SqlDbType.NVarChar).Value = objCIM.RUB22P1
            cmd.Parameters.Add("@RUB23P1", SqlDbType.NVarChar).Value = objCIM.RUB23P1
            cmd.Parameters.Add("@RUB24P1", SqlDbType.NVarChar).Value = objCIM.RUB24P1
            cmd.Parameters.Add("@RUB24P2", SqlDbType.NVarChar).Value = objCIM.RUB24P2
            cmd.Parameters.Add("@RUB24P3", SqlDbType.NVarChar).Value = objCIM.RUB24P3
            cmd.Parameters.Add("@RUB24P4", SqlDbType.NVarChar).Value = objCIM.RUB24P4
            cmd.Parameters.Add("@RUB24P5", SqlDbType.NVarChar).Value = objCIM.RUB24P5
            cmd.Parameters.Add("@RUB24P6", SqlDbType.NVarChar).Value = objCIM.RUB24P6
            cmd.Parameters.Add("@RUB25P1", SqlDbType.NVarChar).Value = objCIM.RUB25P1
            cmd.Parameters.Add("@RUB26P1", SqlDbType.NVarChar).Value = objCIM.RUB26P1
            cmd.Parameters.Add("@RUB26P2", SqlDbType.NVarChar).Value = objCIM.RUB26P2
            cmd.Parameters.Add("@RUB26P3", SqlDbType.NVarChar).Value = objCIM.RUB26P3
            cmd.Parameters.Add("@RUB26P4", SqlDbType.NVarChar).Value = objCIM.RUB26P4
            cmd.Parameters.Add("@RUB27P1", SqlDbType.NVarChar).Value = objCIM.RUB27P1
            cmd.Parameters.Add("@RUB27P2", SqlDbType.NVarChar).Value = objCIM.RUB27P2
            cmd.Parameters.Add("@RUB27P3", SqlDbType.NVarChar).Value = objCIM.RUB27P3
            cmd.Parameters.Add("@RUB27P4", SqlDbType.NVarChar).Value = objCIM.RUB27P4
            cmd.Parameters.Add("@RUB28P1", SqlDbType.NVarChar).Value = objCIM.RUB28P1
            cmd.Parameters.Add("@RUB28P2", SqlDbType.NVarChar).Value = objCIM.RUB28P2
            cmd.Parameters.Add("@RUB28P3", SqlDbType.NVarChar).Value = objCIM.RUB28P3
            cmd.Parameters.Add("@RUB28P4", SqlDbType.NVarChar).Value = objCIM.RUB28P4
            cmd.Parameters.Add("@RUB29P1", SqlDbType.NVarChar).Value = objCIM.RUB29P1
            cmd.Parameters.Add("@RUB30P1", SqlDbType.NVarChar).Value = objCIM.RUB30P1
            cmd.Parameters.Add("@RUB30P2", SqlDbType.NVarChar).Value = objCIM.RUB30P2
            cmd.Parameters.Add("@RUB50P1", SqlDbType.NVarChar).Value = objCIM.RUB50P1
            cmd.Parameters.Add("@RUB51P1", SqlDbType.NVarChar).Value = objCIM.RUB51P1
            cmd.Parameters.Add("@RUB51P2", SqlDbType.NVarChar).Value = objCIM.RUB51P2
            cmd.Parameters.Add("@RUB51P3", SqlDbType.NVarChar).Value = objCIM.RUB51P3
            cmd.Parameters.Add("@RUB51P4", SqlDbType.NVarChar).Value = objCIM.RUB51P4
            cmd.Parameters.Add("@RUB51P5", SqlDbType.NVarChar).Value = objCIM.RUB51P5
            cmd.Parameters.Add("@RUB51P6", SqlDbType.NVarChar).Value = objCIM.RUB51P6
            cmd.Parameters.Add("@RUB51P7", SqlDbType.NVarChar).Value = objCIM.RUB51P7
            cmd.Parameters.Add("@RUB51P8", SqlDbType.NVarChar).Value = objCIM.RUB51P8
            cmd.Parameters.Add("@RUB51P9", SqlDbType.NVarChar).Value = objCIM.RUB51P9
            cmd.Parameters.Add("@RUB56P1", SqlDbType.NVarChar).Value = objCIM.RUB56P1
            cmd.Parameters.Add("@RUB57P1", SqlDbType.NVarChar).Value = objCIM.RUB57P1
            cmd.Parameters.Add("@RUB57P2", SqlDbType.NVarChar).Value = objCIM.RUB57P2
            cmd.Parameters.Add("@RUB57P3", SqlDbType.NVarChar).Value = objCIM.RUB57P3
            cmd.Parameters.Add("@RUB58P1", SqlDbType.NVarChar).Value = objCIM.RUB58P1
            cmd.Parameters.Add("@RUB59P1", SqlDbType.NVarChar).Value = objCIM.RUB59P1

            ' A command on a connection with an open local transaction must have its Transaction
            ' property set. Otherwise ExecuteNonQuery throws, so this assignment has to precede
            ' the call.
            cmd.Transaction = trans
            cmd.ExecuteNonQuery()
            ' The outputs are read only after the commit, so objCIM is not updated when the save
            ' fails.
            trans.Commit()

            ' The returned number is taken only when the caller sent an empty one. For example, a
            ' new record sent with "" receives the procedure's number, while an existing record
            ' keeps its own. In VB a Nothing string also compares equal to "", so it is replaced
            ' too.
            If objCIM.BrojDokumenta = "" Then objCIM.BrojDokumenta = cmd.Parameters("@BrojDokumenta").Value
            ' Izmena is always overwritten with the output value, for new and existing records
            ' alike.
            objCIM.Izmena = paramIzmena.Value
        Catch ex As Exception
            ' The rollback runs only when a transaction was started, because a failure in Open
            ' leaves trans as Nothing.
            If trans IsNot Nothing Then trans.Rollback()
            ' Only the message is passed on; the original exception and its stack trace are not
            ' attached.
            Throw New Exception(ex.Message)
        Finally
            ' Disposes the command and closes the connection on both the success and error paths.
            cmd.Dispose()
            con.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Returns the BrojDokumenta of a CIM row whose BrojOriginalDokumenta equals BrojDeklaracije.
    ''' ExecuteScalar yields the first column of the first row, so with several matches and no ORDER
    ''' BY, any one of them may come back. With no match, the result is Nothing.
    ''' </summary>
    Public Function UcitajBrojCIMZaDeklaraciju(ByVal BrojDeklaracije As String) As String
        Dim con As New SqlConnection(General.GeneralFunctions.ConnString)
        Dim cmd As New SqlCommand
        ' The empty start value is always overwritten by the ExecuteScalar result, so a missing
        ' row gives Nothing rather than "".
        Dim BrojCIM As String = ""

        cmd.Connection = con
        Try
            cmd.CommandText = "SELECT BrojDokumenta FROM CIM WHERE BrojOriginalDokumenta = @BrojDokumenta"
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = BrojDeklaracije

            ' Unlike the adapter in UcitajCIM, ExecuteScalar needs an already open connection,
            ' hence the explicit Open here.
            con.Open()
            ' ExecuteScalar returns Object, and assigning it to a String relies on VB's implicit
            ' conversion.
            BrojCIM = cmd.ExecuteScalar()

            Return BrojCIM
        Catch ex As Exception
            ' Wraps the error the same way as UcitajCIM: the original message plus only its
            ' InnerException.
            Throw New Exception(ex.Message, ex.InnerException)
        Finally
            ' Closes the connection on every path. The command itself is never disposed here.
            con.Close()
        End Try
    End Function

End Class
