Imports System.Data.SqlClient
Imports Logistic.General
Imports Logistic.Documents
Partial Public Class clsERPData


    ''' <summary>
    ''' Inserts one new export declaration and all its child rows from the dataset in one
    ''' transaction, so either everything is stored or, on any error, nothing is. Header fields come
    ''' from the first Deklaracija row only. Every row of each child table is sent, and each row
    ''' carries its own document number rather than the header's.
    ''' </summary>
    Private Sub SnimiNovuDeklaraciju(Deklaracija As DSDeklaracijaERP)

        ' The connection is built from the shared connection string but stays closed until every
        ' header parameter has been filled. This line and the command setup below run before the
        ' Try block. An exception here, such as the ArgumentException SqlConnection raises for a
        ' malformed connection string, reaches the caller as the original exception. It is not
        ' rewrapped by Catch, and the Finally cleanup does not run for it.
        Dim sqlConn As New SqlClient.SqlConnection(GeneralFunctions.ConnString)
        ' One SqlCommand serves every statement in this method: the header insert, each child
        ' insert, the shipment-list flag update and the DCVBIS trim. Its Connection and
        ' Transaction are set once and never change. CommandType, CommandText and Parameters are
        ' reset before each call.
        Dim sqlCmd As New SqlClient.SqlCommand
        ' The header call comes first. With StoredProcedure, SqlClient passes each parameter to
        ' usp_InsertDeklaracija by its name, so the order in which parameters are added below does
        ' not decide which procedure argument receives which value.
        With sqlCmd
            .CommandType = CommandType.StoredProcedure
            .CommandText = "usp_InsertDeklaracija"
        End With
        ' It stays unassigned until BeginTransaction succeeds. The Catch block tests it for
        ' Nothing to decide whether there is anything to roll back.
        Dim sqlTran As SqlClient.SqlTransaction
        ' Every step from filling the parameters to Commit sits inside this block, so any failure
        ' among them passes through Catch and comes out as the rewrapped exception.
        Try
            ' The collection is still empty on this freshly created command, so this call removes
            ' nothing. It keeps the header build in the same shape as every later call on the
            ' shared command.
            sqlCmd.Parameters.Clear()
            ' Only the first row of the Deklaracija table is read. An empty table throws here,
            ' before any database work, and the error reaches the caller through the rethrow
            ' below.
            sqlCmd.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = (Deklaracija.Deklaracija(0).BrojDokumenta)
            ' The document number and the original-document number of the new header both receive
            ' BrojDokumenta of the first row. No separate original-number value is read from the
            ' row for this parameter.
            sqlCmd.Parameters.Add("@BrojOriginalDokumenta", SqlDbType.VarChar).Value = (Deklaracija.Deklaracija(0).BrojDokumenta)
            ' No Size is set on any string parameter in this method, so SqlClient derives each
            ' parameter's size from the length of the value it is given.
            sqlCmd.Parameters.Add("@OrgJedID", SqlDbType.VarChar).Value = (Deklaracija.Deklaracija(0).OrgJedID)
            sqlCmd.Parameters.Add("@KorisnikID", SqlDbType.VarChar).Value = (Deklaracija.Deklaracija(0).KorisnikID)
            sqlCmd.Parameters.Add("@Pozicija", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).Pozicija)
            sqlCmd.Parameters.Add("@Opis", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).Opis)
            ' VrstaDokumentaID is sent as Int. A row value that cannot be converted to a 32-bit
            ' integer fails only when ExecuteNonQuery runs. By then the transaction is open, so
            ' the failure ends in the rollback in Catch.
            sqlCmd.Parameters.Add("@VrstaDokumentaID", SqlDbType.Int).Value = (Deklaracija.Deklaracija(0).VrstaDokumentaID)
            sqlCmd.Parameters.Add("@Postupak", SqlDbType.VarChar).Value = (Deklaracija.Deklaracija(0).Postupak)
            ' Sent as TinyInt, so only 0 to 255 are accepted. A value such as 300 fails when the
            ' header command runs, and the whole save is rolled back before any child row is
            ' written.
            sqlCmd.Parameters.Add("@SpecifikacijaVozila", SqlDbType.TinyInt).Value = (Deklaracija.Deklaracija(0).SpecifikacijaVozila)
            sqlCmd.Parameters.Add("@SpisakPosiljke", SqlDbType.Bit).Value = (Deklaracija.Deklaracija(0).SpisakPosiljke)
            ' Every new declaration gets ERPStatus 3, whatever the row holds.
            sqlCmd.Parameters.Add("@ERPStatus", SqlDbType.Int).Value = (3)
            ' The type is always Export here, and no type is read from the row.
            sqlCmd.Parameters.Add("@TipDokumenta", SqlDbType.TinyInt).Value = (TipDokumenta.Export)
            ' Napomena and most of the free-text fields after it are sent as NVarChar, which keeps
            ' any Unicode characters. Fields declared VarChar in this method go to the server as
            ' non-Unicode text instead.
            sqlCmd.Parameters.Add("@Napomena", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).Napomena)
            sqlCmd.Parameters.Add("@CarinskaOznaka", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).CarinskaOznaka)
            sqlCmd.Parameters.Add("@RUB1P1", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB1P1)
            sqlCmd.Parameters.Add("@RUB1P2", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB1P2)
            sqlCmd.Parameters.Add("@RUB1P3", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB1P3)
            sqlCmd.Parameters.Add("@RUB2P1", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB2P1)
            sqlCmd.Parameters.Add("@RUB2P2", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB2P2)
            sqlCmd.Parameters.Add("@RUB2P3", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB2P3)
            sqlCmd.Parameters.Add("@RUB2P4", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB2P4)
            sqlCmd.Parameters.Add("@RUB2P5", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB2P5)
            ' A few header fields are sent as Int rather than text: RUB3P1, RUB3P2, RUB5P1, RUB6P1
            ' and, further down, RUBDJP3. The typed row must hold a value convertible to a 32-bit
            ' integer for each of them.
            sqlCmd.Parameters.Add("@RUB3P1", SqlDbType.Int).Value = (Deklaracija.Deklaracija(0).RUB3P1)
            sqlCmd.Parameters.Add("@RUB3P2", SqlDbType.Int).Value = (Deklaracija.Deklaracija(0).RUB3P2)
            sqlCmd.Parameters.Add("@RUB4P1", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB4P1)
            sqlCmd.Parameters.Add("@RUB5P1", SqlDbType.Int).Value = (Deklaracija.Deklaracija(0).RUB5P1)
            sqlCmd.Parameters.Add("@RUB6P1", SqlDbType.Int).Value = (Deklaracija.Deklaracija(0).RUB6P1)
            sqlCmd.Parameters.Add("@RUB7P1", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB7P1)
            sqlCmd.Parameters.Add("@RUB7P2", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB7P2)
            sqlCmd.Parameters.Add("@RUB8P1", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB8P1)
            sqlCmd.Parameters.Add("@RUB8P2", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB8P2)
            sqlCmd.Parameters.Add("@RUB8P3", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB8P3)
            sqlCmd.Parameters.Add("@RUB8P4", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB8P4)
            sqlCmd.Parameters.Add("@RUB8P5", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB8P5)
            sqlCmd.Parameters.Add("@RUB9P1", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB9P1)
            sqlCmd.Parameters.Add("@RUB10P1", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB10P1)
            sqlCmd.Parameters.Add("@RUB10P2", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB10P2)
            sqlCmd.Parameters.Add("@RUB11P1", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB11P1)
            sqlCmd.Parameters.Add("@RUB12P1", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB12P1)
            sqlCmd.Parameters.Add("@RUB13P1", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB13P1)
            sqlCmd.Parameters.Add("@RUB14P1", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB14P1)
            sqlCmd.Parameters.Add("@RUB14P2", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB14P2)
            sqlCmd.Parameters.Add("@RUB14P3", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB14P3)
            sqlCmd.Parameters.Add("@RUB14P4", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB14P4)
            sqlCmd.Parameters.Add("@RUB14P5", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB14P5)
            sqlCmd.Parameters.Add("@RUB14PP", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB14PP)
            sqlCmd.Parameters.Add("@RUB15P1", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB15P1)
            sqlCmd.Parameters.Add("@RUB15P2", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB15P2)
            sqlCmd.Parameters.Add("@RUB15P3", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB15P3)
            sqlCmd.Parameters.Add("@RUB16P1", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB16P1)
            sqlCmd.Parameters.Add("@RUB16P2", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB16P2)
            sqlCmd.Parameters.Add("@RUB17P1", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB17P1)
            sqlCmd.Parameters.Add("@RUB17P2", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB17P2)
            sqlCmd.Parameters.Add("@RUB17P3", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB17P3)
            sqlCmd.Parameters.Add("@RUB18P1", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB18P1)
            sqlCmd.Parameters.Add("@RUB18P2", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB18P2)
            sqlCmd.Parameters.Add("@RUB18P3", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB18P3)
            ' RUB19P1 is the only numbered RUB field of the header sent as TinyInt. That limits it
            ' to 0 to 255, like SpecifikacijaVozila above.
            sqlCmd.Parameters.Add("@RUB19P1", SqlDbType.TinyInt).Value = (Deklaracija.Deklaracija(0).RUB19P1)
            sqlCmd.Parameters.Add("@RUB20P1", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB20P1)
            sqlCmd.Parameters.Add("@RUB20P2", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB20P2)
            sqlCmd.Parameters.Add("@RUB20P3", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB20P3)
            sqlCmd.Parameters.Add("@RUB21P1", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB21P1)
            sqlCmd.Parameters.Add("@RUB21P2", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB21P2)
            sqlCmd.Parameters.Add("@RUB21P3", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB21P3)
            sqlCmd.Parameters.Add("@RUB22P1", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB22P1)
            ' RUB22P2 is the one header amount sent as Money, the SQL Server currency type with
            ' four decimal places.
            sqlCmd.Parameters.Add("@RUB22P2", SqlDbType.Money).Value = (Deklaracija.Deklaracija(0).RUB22P2)
            ' Sent as Decimal with no Precision or Scale set on the parameter, so SqlClient takes
            ' both from the decimal value supplied.
            sqlCmd.Parameters.Add("@RUB23P1", SqlDbType.Decimal).Value = (Deklaracija.Deklaracija(0).RUB23P1)
            ' VarChar, not NVarChar, is used for RUB24P1 to RUB26P1, RUB29P1, the RUB48 and RUB49
            ' groups, RUB53P1, RUBAP2 and RUBCP2. Characters outside the server's code page may
            ' not survive in these fields, while the other text fields keep them.
            sqlCmd.Parameters.Add("@RUB24P1", SqlDbType.VarChar).Value = (Deklaracija.Deklaracija(0).RUB24P1)
            sqlCmd.Parameters.Add("@RUB24P2", SqlDbType.VarChar).Value = (Deklaracija.Deklaracija(0).RUB24P2)
            sqlCmd.Parameters.Add("@RUB25P1", SqlDbType.VarChar).Value = (Deklaracija.Deklaracija(0).RUB25P1)
            sqlCmd.Parameters.Add("@RUB26P1", SqlDbType.VarChar).Value = (Deklaracija.Deklaracija(0).RUB26P1)
            sqlCmd.Parameters.Add("@RUB27P1", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB27P1)
            sqlCmd.Parameters.Add("@RUB28P1", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB28P1)
            sqlCmd.Parameters.Add("@RUB28P2", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB28P2)
            sqlCmd.Parameters.Add("@RUB29P1", SqlDbType.VarChar).Value = (Deklaracija.Deklaracija(0).RUB29P1)
            sqlCmd.Parameters.Add("@RUB30P1", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB30P1)
            ' The RUB48 to RUB54 groups hold several numbered parts each, and every part is its
            ' own parameter. Adding a part means a new line here, a matching argument in
            ' usp_InsertDeklaracija and a column on the Deklaracija row.
            sqlCmd.Parameters.Add("@RUB48P1", SqlDbType.VarChar).Value = (Deklaracija.Deklaracija(0).RUB48P1)
            sqlCmd.Parameters.Add("@RUB48P2", SqlDbType.VarChar).Value = (Deklaracija.Deklaracija(0).RUB48P2)
            sqlCmd.Parameters.Add("@RUB48P3", SqlDbType.VarChar).Value = (Deklaracija.Deklaracija(0).RUB48P3)
            sqlCmd.Parameters.Add("@RUB48P4", SqlDbType.VarChar).Value = (Deklaracija.Deklaracija(0).RUB48P4)
            sqlCmd.Parameters.Add("@RUB48P5", SqlDbType.VarChar).Value = (Deklaracija.Deklaracija(0).RUB48P5)
            sqlCmd.Parameters.Add("@RUB49P1", SqlDbType.VarChar).Value = (Deklaracija.Deklaracija(0).RUB49P1)
            sqlCmd.Parameters.Add("@RUB49P2", SqlDbType.VarChar).Value = (Deklaracija.Deklaracija(0).RUB49P2)
            sqlCmd.Parameters.Add("@RUB49P3", SqlDbType.VarChar).Value = (Deklaracija.Deklaracija(0).RUB49P3)
            sqlCmd.Parameters.Add("@RUB49P4", SqlDbType.VarChar).Value = (Deklaracija.Deklaracija(0).RUB49P4)
            sqlCmd.Parameters.Add("@RUB50P1", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB50P1)
            sqlCmd.Parameters.Add("@RUB50P2", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB50P2)
            sqlCmd.Parameters.Add("@RUB50P3", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB50P3)
            sqlCmd.Parameters.Add("@RUB50P4", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB50P4)
            sqlCmd.Parameters.Add("@RUB50P5", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB50P5)
            sqlCmd.Parameters.Add("@RUB50P6", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB50P6)
            sqlCmd.Parameters.Add("@RUB51P1", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB51P1)
            sqlCmd.Parameters.Add("@RUB51P2", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB51P2)
            sqlCmd.Parameters.Add("@RUB51P3", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB51P3)
            sqlCmd.Parameters.Add("@RUB51P4", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB51P4)
            sqlCmd.Parameters.Add("@RUB51P5", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB51P5)
            sqlCmd.Parameters.Add("@RUB51P6", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB51P6)
            sqlCmd.Parameters.Add("@RUB52P1", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB52P1)
            sqlCmd.Parameters.Add("@RUB52P2", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB52P2)
            sqlCmd.Parameters.Add("@RUB52P3", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB52P3)
            sqlCmd.Parameters.Add("@RUB52P4", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB52P4)
            sqlCmd.Parameters.Add("@RUB53P1", SqlDbType.VarChar).Value = (Deklaracija.Deklaracija(0).RUB53P1)
            sqlCmd.Parameters.Add("@RUB54P1", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB54P1)
            sqlCmd.Parameters.Add("@RUB54P2", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB54P2)
            sqlCmd.Parameters.Add("@RUB54P3", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB54P3)
            sqlCmd.Parameters.Add("@RUB54P4", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUB54P4)
            ' The RUBAP, RUBCP, RUBDJP and RUBBP fields use letters instead of numbers in their
            ' names. They are still read from the same first header row as every other header
            ' field.
            sqlCmd.Parameters.Add("@RUBAP1", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUBAP1)
            sqlCmd.Parameters.Add("@RUBAP2", SqlDbType.VarChar).Value = (Deklaracija.Deklaracija(0).RUBAP2)
            sqlCmd.Parameters.Add("@RUBAP3", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUBAP3)
            sqlCmd.Parameters.Add("@RUBCP1", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUBCP1)
            sqlCmd.Parameters.Add("@RUBCP2", SqlDbType.VarChar).Value = (Deklaracija.Deklaracija(0).RUBCP2)
            sqlCmd.Parameters.Add("@RUBCP3", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUBCP3)
            sqlCmd.Parameters.Add("@RUBDJP1", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUBDJP1)
            sqlCmd.Parameters.Add("@RUBDJP2", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUBDJP2)
            ' RUBDJP3 is the only Int among the lettered header fields. The other lettered fields
            ' are text.
            sqlCmd.Parameters.Add("@RUBDJP3", SqlDbType.Int).Value = (Deklaracija.Deklaracija(0).RUBDJP3)
            sqlCmd.Parameters.Add("@RUBDJP4", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUBDJP4)
            sqlCmd.Parameters.Add("@RUBDJP5", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUBDJP5)
            ' This is the last plain header field. No mapping is generated between dataset columns
            ' and procedure arguments, so a header field exists in the database only if a line for
            ' it is present in this list.
            sqlCmd.Parameters.Add("@RUBBP1", SqlDbType.NVarChar).Value = (Deklaracija.Deklaracija(0).RUBBP1)

            ' Holds the header's row version as returned by usp_InsertDeklaracija. Each goods item
            ' below is inserted with it.
            Dim Izmena(0) As Byte
            ' InputOutput: the row's current Izmena goes in, and the value set by the procedure
            ' comes back in the same parameter.
            Dim paramTMS As New SqlParameter("@Izmena", SqlDbType.Timestamp)
            paramTMS.Direction = ParameterDirection.InputOutput
            ' A Timestamp parameter carries a byte array. The value supplied comes from the same
            ' first header row as all other header fields.
            paramTMS.Value = Deklaracija.Deklaracija(0).Izmena 'TimeStamp
            ' This is the only parameter in the method read back after execution. It must still be
            ' in the collection when the value is taken after ExecuteNonQuery, because the Clear
            ' at the start of the first child loop discards it.
            sqlCmd.Parameters.Add(paramTMS)

            ' The connection opens only after the header parameters are built, so a failure while
            ' reading the header row leaves no connection or transaction to clean up.
            sqlConn.Open()
            ' Connection only has to be assigned before the first Execute call, so its position
            ' relative to Open does not matter.
            sqlCmd.Connection = sqlConn
            ' The default isolation level is ReadCommitted. Everything from here to Commit is one
            ' transaction: the header first, then items, duties, attached documents, document and
            ' vehicle specifications, shipment lists and value declarations, in that order.
            sqlTran = sqlConn.BeginTransaction
            sqlCmd.Transaction = sqlTran

            ' The row count returned by ExecuteNonQuery is ignored, and only an exception stops
            ' the save. The header is inserted before any child row, so procedures called later in
            ' this transaction already see it.
            sqlCmd.ExecuteNonQuery()

            ' The output value can be read here because ExecuteNonQuery has finished and no reader
            ' is open. If the procedure leaves it as DBNull, the conversion to Byte() throws and
            ' the whole save rolls back.
            Izmena = paramTMS.Value

            ' An empty child table skips its loop with no error, and the same holds for every loop
            ' below.
            For Each Naimenovanje As DSDeklaracijaERP.DeklaracijaNaimenovanjeRow In Deklaracija.DeklaracijaNaimenovanje
                ' Items are inserted in the dataset's row order, one procedure call and one round
                ' trip per row.
                With sqlCmd
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "usp_InsertNaimenovanje"
                End With
                ' One command object is reused for every call. Clearing drops the previous call's
                ' parameters, which the next procedure would otherwise receive as extra arguments.
                ' Reusing the object also keeps the Transaction set at the start, which SqlClient
                ' requires for every command on a connection with an open local transaction.
                sqlCmd.Parameters.Clear()
                sqlCmd.Parameters.Add("@BrojDeklaracije", SqlDbType.VarChar).Value = (Naimenovanje.BrojDeklaracije)
                ' Items are inserted before the duties, attached documents and document
                ' specifications. Those rows carry item numbers in their NaimRBr or RBNaimenovanje
                ' columns, so the items they name already exist in this transaction when they are
                ' saved.
                sqlCmd.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = (Naimenovanje.RedniBroj)
                ' The customs and tax rates are sent as Money, like most item amounts.
                sqlCmd.Parameters.Add("@StopaCarine", SqlDbType.Money).Value = (Naimenovanje.StopaCarine)
                sqlCmd.Parameters.Add("@StopaPoreza", SqlDbType.Money).Value = (Naimenovanje.StopaPoreza)
                sqlCmd.Parameters.Add("@SifraAkciza", SqlDbType.VarChar).Value = (Naimenovanje.SifraAkciza)
                ' Sent as TinyInt, so the item's value must lie between 0 and 255, or the save
                ' fails and is rolled back.
                sqlCmd.Parameters.Add("@SpecifikacijaIsprava", SqlDbType.TinyInt).Value = (Naimenovanje.SpecifikacijaIsprava)
                sqlCmd.Parameters.Add("@RUB31P1", SqlDbType.Int).Value = (Naimenovanje.RUB31P1)
                sqlCmd.Parameters.Add("@RUB31P2", SqlDbType.NVarChar).Value = (Naimenovanje.RUB31P2)
                ' RUB31P3, RUB31P4 and RUB44P1 are sent as NText, the large Unicode text type. The
                ' other item text fields are NVarChar.
                sqlCmd.Parameters.Add("@RUB31P3", SqlDbType.NText).Value = (Naimenovanje.RUB31P3)
                sqlCmd.Parameters.Add("@RUB31P4", SqlDbType.NText).Value = (Naimenovanje.RUB31P4)
                sqlCmd.Parameters.Add("@RUB33P1", SqlDbType.VarChar).Value = (Naimenovanje.RUB33P1)
                sqlCmd.Parameters.Add("@RUB33P2", SqlDbType.VarChar).Value = (Naimenovanje.RUB33P2)
                sqlCmd.Parameters.Add("@RUB33P3", SqlDbType.VarChar).Value = (Naimenovanje.RUB33P3)
                sqlCmd.Parameters.Add("@RUB33P4I", SqlDbType.VarChar).Value = (Naimenovanje.RUB33P4I)
                sqlCmd.Parameters.Add("@RUB33P4II", SqlDbType.VarChar).Value = (Naimenovanje.RUB33P4II)
                sqlCmd.Parameters.Add("@RUB33P5I", SqlDbType.VarChar).Value = (Naimenovanje.RUB33P5I)
                sqlCmd.Parameters.Add("@RUB33P5II", SqlDbType.VarChar).Value = (Naimenovanje.RUB33P5II)
                sqlCmd.Parameters.Add("@RUB34P1", SqlDbType.NVarChar).Value = (Naimenovanje.RUB34P1)
                ' RUB35P1, RUB38P1, RUB41P1, RUB42P1, RUB45P1 and RUB46P1 are sent as Money, a
                ' fixed type with four decimal places, rather than as Decimal.
                sqlCmd.Parameters.Add("@RUB35P1", SqlDbType.Money).Value = (Naimenovanje.RUB35P1)
                sqlCmd.Parameters.Add("@RUB36P1", SqlDbType.NVarChar).Value = (Naimenovanje.RUB36P1)
                sqlCmd.Parameters.Add("@RUB37P1I", SqlDbType.NVarChar).Value = (Naimenovanje.RUB37P1I)
                sqlCmd.Parameters.Add("@RUB37P1II", SqlDbType.NVarChar).Value = (Naimenovanje.RUB37P1II)
                sqlCmd.Parameters.Add("@RUB37P2", SqlDbType.NVarChar).Value = (Naimenovanje.RUB37P2)
                sqlCmd.Parameters.Add("@RUB38P1", SqlDbType.Money).Value = (Naimenovanje.RUB38P1)
                sqlCmd.Parameters.Add("@RUB39P1", SqlDbType.NVarChar).Value = (Naimenovanje.RUB39P1)
                sqlCmd.Parameters.Add("@RUB39P2", SqlDbType.NVarChar).Value = (Naimenovanje.RUB39P2)
                sqlCmd.Parameters.Add("@RUB40P1", SqlDbType.VarChar).Value = (Naimenovanje.RUB40P1)
                sqlCmd.Parameters.Add("@RUB40P2", SqlDbType.VarChar).Value = (Naimenovanje.RUB40P2)
                sqlCmd.Parameters.Add("@RUB40P3", SqlDbType.VarChar).Value = (Naimenovanje.RUB40P3)
                sqlCmd.Parameters.Add("@RUB40P4", SqlDbType.VarChar).Value = (Naimenovanje.RUB40P4)
                ' RUB40P5 is the one Int in the RUB40 group. The other four parts go as VarChar.
                sqlCmd.Parameters.Add("@RUB40P5", SqlDbType.Int).Value = (Naimenovanje.RUB40P5)
                sqlCmd.Parameters.Add("@RUB41P1", SqlDbType.Money).Value = (Naimenovanje.RUB41P1)
                sqlCmd.Parameters.Add("@RUB42P1", SqlDbType.Money).Value = (Naimenovanje.RUB42P1)
                ' RUB43P1 is sent as Int, so the row must hold a whole number in 32-bit range.
                sqlCmd.Parameters.Add("@RUB43P1", SqlDbType.Int).Value = (Naimenovanje.RUB43P1)
                sqlCmd.Parameters.Add("@RUB44P1", SqlDbType.NText).Value = (Naimenovanje.RUB44P1)
                sqlCmd.Parameters.Add("@RUB45P1", SqlDbType.Money).Value = (Naimenovanje.RUB45P1)
                sqlCmd.Parameters.Add("@RUB46P1", SqlDbType.Money).Value = (Naimenovanje.RUB46P1)
                sqlCmd.Parameters.Add("@RUB47P1", SqlDbType.NVarChar).Value = (Naimenovanje.RUB47P1)
                ' The same header value goes to every goods item as a plain input. All items
                ' therefore carry the version read right after the header insert, not one changed
                ' by a later step.
                sqlCmd.Parameters.Add("@Izmena", SqlDbType.Timestamp).Value = (Izmena)

                ' An error on any item, including the last, undoes the header and all earlier
                ' items through the rollback in Catch.
                sqlCmd.ExecuteNonQuery()
            Next
            ' Duty rows are saved only after all items. Each row names its item through NaimRbr
            ' and its own position through RedniBroj, both sent as Int.
            For Each Obracun As DSDeklaracijaERP.DeklaracijaObracunRow In Deklaracija.DeklaracijaObracun
                With sqlCmd
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "usp_InsertObracunDazbina"
                End With
                sqlCmd.Parameters.Clear()
                sqlCmd.Parameters.Add("@BrojDeklaracije", SqlDbType.VarChar).Value = (Obracun.BrojDeklaracije)
                sqlCmd.Parameters.Add("@NaimRBr", SqlDbType.Int).Value = (Obracun.NaimRbr)
                sqlCmd.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = (Obracun.RedniBroj)
                sqlCmd.Parameters.Add("@Vrsta", SqlDbType.VarChar).Value = (Obracun.Vrsta)
                ' The base, rate and amount are sent as VarChar text, not as Money or Decimal, so
                ' usp_InsertObracunDazbina receives them as strings.
                sqlCmd.Parameters.Add("@Osnovica", SqlDbType.VarChar).Value = (Obracun.Osnovica)
                sqlCmd.Parameters.Add("@Stopa", SqlDbType.VarChar).Value = (Obracun.Stopa)
                sqlCmd.Parameters.Add("@Iznos", SqlDbType.VarChar).Value = (Obracun.Iznos)
                ' The payment method is also plain VarChar text.
                sqlCmd.Parameters.Add("@NacinPlacanja", SqlDbType.VarChar).Value = (Obracun.NacinPlacanja)

                sqlCmd.ExecuteNonQuery()
            Next
            ' Attached-document rows come after the duties. Like them, each row carries an item
            ' number in NaimRBr and its own RedniBroj.
            For Each NaimPrilozeneIsprave As DSDeklaracijaERP.NaimPrilozeneIspraveRow In Deklaracija.NaimPrilozeneIsprave
                With sqlCmd
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "usp_InsertPrilozenaIsprava"
                End With
                sqlCmd.Parameters.Clear()
                sqlCmd.Parameters.Add("@BrojDeklaracije", SqlDbType.VarChar).Value = (NaimPrilozeneIsprave.BrojDeklaracije)
                sqlCmd.Parameters.Add("@NaimRBr", SqlDbType.Int).Value = (NaimPrilozeneIsprave.NaimRBr)
                sqlCmd.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = (NaimPrilozeneIsprave.RedniBroj)
                sqlCmd.Parameters.Add("@Sifra", SqlDbType.VarChar).Value = (NaimPrilozeneIsprave.Sifra)
                ' The procedure parameter is @S while the row column is Zbirni, so renaming either
                ' side must keep this pairing.
                sqlCmd.Parameters.Add("@S", SqlDbType.VarChar).Value = (NaimPrilozeneIsprave.Zbirni)
                sqlCmd.Parameters.Add("@OriginalDok", SqlDbType.NVarChar).Value = (NaimPrilozeneIsprave.OriginalDok)
                ' The amount is again sent as VarChar text, as in the duty rows.
                sqlCmd.Parameters.Add("@Iznos", SqlDbType.VarChar).Value = (NaimPrilozeneIsprave.Iznos)
                sqlCmd.Parameters.Add("@CI", SqlDbType.VarChar).Value = (NaimPrilozeneIsprave.CI)
                sqlCmd.Parameters.Add("@VrstaIsprave", SqlDbType.NVarChar).Value = (NaimPrilozeneIsprave.VrstaIsprave)
                sqlCmd.Parameters.Add("@BrojDok", SqlDbType.NVarChar).Value = (NaimPrilozeneIsprave.BrojDok)
                ' Godina and Datum go as VarChar strings here, whereas the shipment list and DCV
                ' send Datum as DateTime. This procedure therefore receives the date as text.
                sqlCmd.Parameters.Add("@Godina", SqlDbType.VarChar).Value = (NaimPrilozeneIsprave.Godina)
                sqlCmd.Parameters.Add("@Proizvod", SqlDbType.NVarChar).Value = (NaimPrilozeneIsprave.Proizvod)
                sqlCmd.Parameters.Add("@Datum", SqlDbType.VarChar).Value = (NaimPrilozeneIsprave.Datum)
                sqlCmd.Parameters.Add("@PIB", SqlDbType.VarChar).Value = (NaimPrilozeneIsprave.PIB)
                sqlCmd.Parameters.Add("@Valuta", SqlDbType.VarChar).Value = (NaimPrilozeneIsprave.Valuta)

                sqlCmd.ExecuteNonQuery()
            Next
            ' Saved for every row present, regardless of the SpecifikacijaIsprava value on the
            ' items.
            For Each SpecifikacijaIsprava As DSDeklaracijaERP.SpecifikacijaIspravaRow In Deklaracija.SpecifikacijaIsprava
                With sqlCmd
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "usp_SnimiSpecifikacijuIsprava"
                End With
                sqlCmd.Parameters.Clear()
                ' Document-specification rows are saved after the attached documents. Their
                ' document number comes from each row itself.
                sqlCmd.Parameters.Add("@BrojDeklaracije", SqlDbType.VarChar).Value = (SpecifikacijaIsprava.BrojDeklaracije)
                ' RBNaimenovanje holds the item number. Naimenovanje further down is a separate
                ' Int column of the same row.
                sqlCmd.Parameters.Add("@RBNaimenovanje", SqlDbType.Int).Value = (SpecifikacijaIsprava.RBNaimenovanje)
                sqlCmd.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = (SpecifikacijaIsprava.RedniBroj)
                sqlCmd.Parameters.Add("@CarinskaIspostava", SqlDbType.VarChar).Value = (SpecifikacijaIsprava.CarinskaIspostava)
                sqlCmd.Parameters.Add("@VrstaIsprave", SqlDbType.VarChar).Value = (SpecifikacijaIsprava.VrstaIsprave)
                sqlCmd.Parameters.Add("@BrojIsprave", SqlDbType.VarChar).Value = (SpecifikacijaIsprava.BrojIsprave)
                sqlCmd.Parameters.Add("@Godina", SqlDbType.VarChar).Value = (SpecifikacijaIsprava.Godina)
                sqlCmd.Parameters.Add("@Naimenovanje", SqlDbType.Int).Value = (SpecifikacijaIsprava.Naimenovanje)
                ' BrutoMasa is sent as Decimal with no Precision or Scale set, so SqlClient takes
                ' them from the value. BrojKoleta below must fit a 32-bit integer.
                sqlCmd.Parameters.Add("@BrutoMasa", SqlDbType.Decimal).Value = (SpecifikacijaIsprava.BrutoMasa)
                sqlCmd.Parameters.Add("@BrojKoleta", SqlDbType.Int).Value = (SpecifikacijaIsprava.BrojKoleta)

                ' One call per specification row. An empty table adds nothing, and a failing row
                ' rolls back everything saved so far.
                sqlCmd.ExecuteNonQuery()
            Next
            ' Saved for every row present, regardless of the header's SpecifikacijaVozila value.
            For Each SpecifikacijaVozila As DSDeklaracijaERP.SpecifikacijaVozilaRow In Deklaracija.SpecifikacijaVozila
                ' Vehicle rows are the fifth child table and are written after the document
                ' specifications.
                With sqlCmd
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "usp_SnimiSpecifikacijaVozila"
                End With
                sqlCmd.Parameters.Clear()
                sqlCmd.Parameters.Add("@BrojDeklaracije", SqlDbType.VarChar).Value = (SpecifikacijaVozila.BrojDeklaracije)
                ' Only RedniBroj and the document number identify a vehicle row. The registration
                ' numbers and country below are NVarChar text.
                sqlCmd.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = (SpecifikacijaVozila.RedniBroj)
                sqlCmd.Parameters.Add("@RegBroj", SqlDbType.NVarChar).Value = (SpecifikacijaVozila.RegBroj)
                sqlCmd.Parameters.Add("@RegBrojPrikolice", SqlDbType.NVarChar).Value = (SpecifikacijaVozila.RegBrojPrikolice)
                sqlCmd.Parameters.Add("@Zemlja", SqlDbType.NVarChar).Value = (SpecifikacijaVozila.Zemlja)

                ' Each vehicle row is a separate procedure call within the same transaction.
                sqlCmd.ExecuteNonQuery()
            Next
            ' Each list row is inserted under its own BrojDokumenta, and its BrojOriginalDokumenta
            ' is what ties it back to a declaration below.
            For Each SpisakPosiljke As DSDeklaracijaERP.SpisakPosiljkeRow In Deklaracija.SpisakPosiljke
                ' Each shipment-list row makes two calls: the insert through
                ' usp_SnimiSpisakPosiljke, then the flag update as a text command.
                With sqlCmd
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "usp_SnimiSpisakPosiljke"
                End With
                sqlCmd.Parameters.Clear()
                ' The list's document number is NVarChar here, while the declaration header's is
                ' VarChar.
                sqlCmd.Parameters.Add("@BrojDokumenta", SqlDbType.NVarChar).Value = (SpisakPosiljke.BrojDokumenta)
                sqlCmd.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = (SpisakPosiljke.RedniBroj)
                sqlCmd.Parameters.Add("@BrojOriginalDokumenta", SqlDbType.NVarChar).Value = (SpisakPosiljke.BrojOriginalDokumenta)
                ' OrgJedID and KorisnikID come from the list row, not from the declaration header,
                ' so a list can carry values that differ from the header's.
                sqlCmd.Parameters.Add("@OrgJedID", SqlDbType.NVarChar).Value = (SpisakPosiljke.OrgJedID)
                sqlCmd.Parameters.Add("@KorisnikID", SqlDbType.NVarChar).Value = (SpisakPosiljke.KorisnikID)
                sqlCmd.Parameters.Add("@Pozicija", SqlDbType.NVarChar).Value = (SpisakPosiljke.Pozicija)
                sqlCmd.Parameters.Add("@Opis", SqlDbType.NVarChar).Value = (SpisakPosiljke.Opis)
                sqlCmd.Parameters.Add("@VrstaDokumentaID", SqlDbType.Int).Value = (SpisakPosiljke.VrstaDokumentaID)
                ' TipDokumenta comes from the row and is sent as Int. The header, by contrast,
                ' fixes it to Export and sends it as TinyInt.
                sqlCmd.Parameters.Add("@TipDokumenta", SqlDbType.Int).Value = (SpisakPosiljke.TipDokumenta)
                ' SQL Server's DateTime type starts in the year 1753. A row date earlier than
                ' that, such as DateTime.MinValue, fails when the command runs and rolls back the
                ' whole save.
                sqlCmd.Parameters.Add("@Datum", SqlDbType.DateTime).Value = (SpisakPosiljke.Datum)
                ' Datum2 is read from the client machine's local clock separately for each row, so
                ' rows in one save can differ slightly and never use the server's time.
                sqlCmd.Parameters.Add("@Datum2", SqlDbType.DateTime).Value = (Date.Now)
                ' Postupak is sent as Int here, while the declaration header sends its Postupak as
                ' VarChar.
                sqlCmd.Parameters.Add("@Postupak", SqlDbType.Int).Value = (SpisakPosiljke.Postupak)

                ' These RUB names repeat header names but are read from the shipment-list row and
                ' sent to usp_SnimiSpisakPosiljke, so they are separate values. All of them are
                ' NVarChar.
                sqlCmd.Parameters.Add("@RUB1P1", SqlDbType.NVarChar).Value = (SpisakPosiljke.RUB1P1)
                sqlCmd.Parameters.Add("@RUB1P2", SqlDbType.NVarChar).Value = (SpisakPosiljke.RUB1P2)
                sqlCmd.Parameters.Add("@RUB1P3", SqlDbType.NVarChar).Value = (SpisakPosiljke.RUB1P3)
                sqlCmd.Parameters.Add("@RUB1P4", SqlDbType.NVarChar).Value = (SpisakPosiljke.RUB1P4)
                sqlCmd.Parameters.Add("@RUB1P5", SqlDbType.NVarChar).Value = (SpisakPosiljke.RUB1P5)
                sqlCmd.Parameters.Add("@RUB1P6", SqlDbType.NVarChar).Value = (SpisakPosiljke.RUB1P6)
                sqlCmd.Parameters.Add("@RUB1P7", SqlDbType.NVarChar).Value = (SpisakPosiljke.RUB1P7)
                sqlCmd.Parameters.Add("@RUB2P1", SqlDbType.NVarChar).Value = (SpisakPosiljke.RUB2P1)
                sqlCmd.Parameters.Add("@RUB3P1", SqlDbType.NVarChar).Value = (SpisakPosiljke.RUB3P1)
                sqlCmd.Parameters.Add("@RUB4P1", SqlDbType.NVarChar).Value = (SpisakPosiljke.RUB4P1)
                sqlCmd.Parameters.Add("@RUB5P1", SqlDbType.NVarChar).Value = (SpisakPosiljke.RUB5P1)
                sqlCmd.Parameters.Add("@RUB6P1", SqlDbType.NVarChar).Value = (SpisakPosiljke.RUB6P1)
                sqlCmd.Parameters.Add("@RUB7P1", SqlDbType.NVarChar).Value = (SpisakPosiljke.RUB7P1)
                sqlCmd.Parameters.Add("@RUB7P2", SqlDbType.NVarChar).Value = (SpisakPosiljke.RUB7P2)
                sqlCmd.Parameters.Add("@RUB7P3", SqlDbType.NVarChar).Value = (SpisakPosiljke.RUB7P3)
                ' The insert runs before the flag update. If usp_SnimiSpisakPosiljke fails for a
                ' row, the update for that row never runs, and the rollback undoes the earlier
                ' ones.
                sqlCmd.ExecuteNonQuery()
                With sqlCmd
                    ' CommandType switches to Text here, which is why every loop sets CommandType
                    ' again instead of relying on the value set at the top.
                    .CommandType = CommandType.Text
                    ' Runs once per shipment-list row and sets the flag on the declaration whose
                    ' BrojDokumenta equals the list row's BrojOriginalDokumenta. Repeats change
                    ' nothing because the value is always 1, and a missing match updates zero rows
                    ' without an error. It runs in the same transaction, so it sees the header
                    ' inserted above, and for a matching header it replaces the value passed there
                    ' as @SpisakPosiljke.
                    .CommandText = "UPDATE Deklaracija SET SpisakPosiljke = 1 WHERE BrojDokumenta = @BrojOriginalDokumenta"
                End With
                ' After the clear, the UPDATE receives only the one parameter its text names.
                sqlCmd.Parameters.Clear()
                sqlCmd.Parameters.Add("@BrojOriginalDokumenta", SqlDbType.NVarChar).Value = (SpisakPosiljke.BrojOriginalDokumenta)
                ' The number of updated rows is not checked. A list whose original-document number
                ' matches no declaration is still saved, and the method carries on.
                sqlCmd.ExecuteNonQuery()

            Next
            ' Each DCV row first trims its stored detail rows and only then saves its own header
            ' fields.
            For Each DCV As DSDeklaracijaERP.DCVRow In Deklaracija.DCV
                With sqlCmd
                    .CommandType = CommandType.Text
                    ' Before the value declaration header is saved, this removes every stored
                    ' detail row of the document whose RedniBroj is above the number of DCVBIS
                    ' rows of this document in the dataset. A longer earlier list therefore leaves
                    ' no tail behind the rows saved below. Example: the dataset holds 3 DCVBIS rows
                    ' of this document and the table holds 5, so rows 4 and 5 are deleted. With no
                    ' DCVBIS rows the limit is 0, and every row with RedniBroj above 0 is removed.
                    .CommandText = "DELETE DCVBIS WHERE BrojDokumenta=@BrojDokumenta AND RedniBroj>@RedniBroj"
                End With
                ' The trim's parameters replace the last parameters used by the previous command,
                ' whichever table that was.
                sqlCmd.Parameters.Clear()
                ' The limit is the count of the DCVBIS rows belonging to this DCV document. It
                ' lines up with the saved rows only when they are numbered 1 to Count without
                ' gaps. Text commands bind parameters by name, so their order in the collection
                ' does not matter.
                sqlCmd.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = Deklaracija.DCVBIS.Cast(Of DSDeklaracijaERP.DCVBISRow)().Count(Function(r) r.BrojDokumenta = DCV.BrojDokumenta)
                ' The DELETE takes the document number as VarChar, while usp_SnimiDCV below
                ' receives it as NVarChar and usp_SnimiDCVBIS as VarChar again.
                sqlCmd.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = (DCV.BrojDokumenta)
                ' The delete runs inside the transaction. If any later step fails, the rollback
                ' restores the removed detail rows along with everything else.
                sqlCmd.ExecuteNonQuery()


                With sqlCmd
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "usp_SnimiDCV"
                End With
                sqlCmd.Parameters.Clear()
                ' The value-declaration header takes its original-document number from the DCV row
                ' itself, not from the declaration header.
                sqlCmd.Parameters.Add("@BrojDokumenta", SqlDbType.NVarChar).Value = (DCV.BrojDokumenta)
                sqlCmd.Parameters.Add("@BrojOriginalDokumenta", SqlDbType.NVarChar).Value = (DCV.BrojOriginalDokumenta)
                sqlCmd.Parameters.Add("@OrgJedID", SqlDbType.NVarChar).Value = (DCV.OrgJedID)
                sqlCmd.Parameters.Add("@KorisnikID", SqlDbType.NVarChar).Value = (DCV.KorisnikID)
                sqlCmd.Parameters.Add("@Pozicija", SqlDbType.NVarChar).Value = (DCV.Pozicija)
                sqlCmd.Parameters.Add("@Opis", SqlDbType.NVarChar).Value = (DCV.Opis)
                sqlCmd.Parameters.Add("@VrstaDokumentaID", SqlDbType.Int).Value = (DCV.VrstaDokumentaID)
                ' As with the shipment list, TipDokumenta comes from the row and is sent as Int.
                sqlCmd.Parameters.Add("@TipDokumenta", SqlDbType.Int).Value = (DCV.TipDokumenta)
                ' The same DateTime range applies: a date before 1753 fails at execution and rolls
                ' back the save.
                sqlCmd.Parameters.Add("@Datum", SqlDbType.DateTime).Value = (DCV.Datum)
                ' Like the shipment list, this second date comes from the client's local clock at
                ' the moment of the call, not from the row.
                sqlCmd.Parameters.Add("@Datum2", SqlDbType.DateTime).Value = (Date.Now)
                sqlCmd.Parameters.Add("@Postupak", SqlDbType.Int).Value = (DCV.Postupak)
                ' All remaining DCV fields, including those with A, B or C in their names and
                ' RSBP1, are sent as NVarChar text.
                sqlCmd.Parameters.Add("@RUB1P1", SqlDbType.NVarChar).Value = (DCV.RUB1P1)
                sqlCmd.Parameters.Add("@RUB1P2", SqlDbType.NVarChar).Value = (DCV.RUB1P2)
                sqlCmd.Parameters.Add("@RUB1P3", SqlDbType.NVarChar).Value = (DCV.RUB1P3)
                sqlCmd.Parameters.Add("@RUB2P1", SqlDbType.NVarChar).Value = (DCV.RUB2P1)
                sqlCmd.Parameters.Add("@RUB2P2", SqlDbType.NVarChar).Value = (DCV.RUB2P2)
                sqlCmd.Parameters.Add("@RUB2P3", SqlDbType.NVarChar).Value = (DCV.RUB2P3)
                sqlCmd.Parameters.Add("@RUB2P4", SqlDbType.NVarChar).Value = (DCV.RUB2P4)
                sqlCmd.Parameters.Add("@RUB2P5", SqlDbType.NVarChar).Value = (DCV.RUB2P5)
                sqlCmd.Parameters.Add("@RUB2P6", SqlDbType.NVarChar).Value = (DCV.RUB2P6)
                sqlCmd.Parameters.Add("@RSBP1", SqlDbType.NVarChar).Value = (DCV.RSBP1)
                sqlCmd.Parameters.Add("@RUB3P1", SqlDbType.NVarChar).Value = (DCV.RUB3P1)
                sqlCmd.Parameters.Add("@RUB4P1", SqlDbType.NVarChar).Value = (DCV.RUB4P1)
                sqlCmd.Parameters.Add("@RUB5P1", SqlDbType.NVarChar).Value = (DCV.RUB5P1)
                sqlCmd.Parameters.Add("@RUB5P2", SqlDbType.NVarChar).Value = (DCV.RUB5P2)
                sqlCmd.Parameters.Add("@RUB6P1", SqlDbType.NVarChar).Value = (DCV.RUB6P1)
                sqlCmd.Parameters.Add("@RUB7P1", SqlDbType.NVarChar).Value = (DCV.RUB7P1)
                sqlCmd.Parameters.Add("@RUB7A1", SqlDbType.NVarChar).Value = (DCV.RUB7A1)
                sqlCmd.Parameters.Add("@RUB7A2", SqlDbType.NVarChar).Value = (DCV.RUB7A2)
                sqlCmd.Parameters.Add("@RUB7B1", SqlDbType.NVarChar).Value = (DCV.RUB7B1)
                sqlCmd.Parameters.Add("@RUB7B2", SqlDbType.NVarChar).Value = (DCV.RUB7B2)
                sqlCmd.Parameters.Add("@RUB7C1", SqlDbType.NVarChar).Value = (DCV.RUB7C1)
                sqlCmd.Parameters.Add("@RUB7C2", SqlDbType.NVarChar).Value = (DCV.RUB7C2)
                sqlCmd.Parameters.Add("@RUB8P1", SqlDbType.NVarChar).Value = (DCV.RUB8P1)
                sqlCmd.Parameters.Add("@RUB8A1", SqlDbType.NVarChar).Value = (DCV.RUB8A1)
                sqlCmd.Parameters.Add("@RUB8A2", SqlDbType.NVarChar).Value = (DCV.RUB8A2)
                sqlCmd.Parameters.Add("@RUB8B1", SqlDbType.NVarChar).Value = (DCV.RUB8B1)
                sqlCmd.Parameters.Add("@RUB8B2", SqlDbType.NVarChar).Value = (DCV.RUB8B2)
                sqlCmd.Parameters.Add("@RUB9P1", SqlDbType.NVarChar).Value = (DCV.RUB9P1)
                sqlCmd.Parameters.Add("@RUB9A1", SqlDbType.NVarChar).Value = (DCV.RUB9A1)
                sqlCmd.Parameters.Add("@RUB9A2", SqlDbType.NVarChar).Value = (DCV.RUB9A2)
                sqlCmd.Parameters.Add("@RUB9B1", SqlDbType.NVarChar).Value = (DCV.RUB9B1)
                sqlCmd.Parameters.Add("@RUB9B2", SqlDbType.NVarChar).Value = (DCV.RUB9B2)
                sqlCmd.Parameters.Add("@RUB10P1", SqlDbType.NVarChar).Value = (DCV.RUB10P1)
                sqlCmd.Parameters.Add("@RUB10P2", SqlDbType.NVarChar).Value = (DCV.RUB10P2)
                sqlCmd.Parameters.Add("@RUB10P3", SqlDbType.NVarChar).Value = (DCV.RUB10P3)
                sqlCmd.Parameters.Add("@RUB10P4", SqlDbType.NVarChar).Value = (DCV.RUB10P4)

                ' Saves happen per DCV row right after its own trim. With two DCV documents the
                ' order is trim one, save one, trim two, save two.
                sqlCmd.ExecuteNonQuery()

            Next
            ' Detail rows are saved only after every DCV delete above has run, so a trim can never
            ' remove a row written in this call.
            For Each DCVIS As DSDeklaracijaERP.DCVBISRow In Deklaracija.DCVBIS

                With sqlCmd
                    .CommandType = CommandType.StoredProcedure
                    .CommandText = "usp_SnimiDCVBIS"
                End With
                sqlCmd.Parameters.Clear()
                ' Stored rows numbered at or below the count stay in the table after the trim.
                ' Here this procedure is called for each detail row with the same BrojDokumenta
                ' and RedniBroj pair.
                sqlCmd.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = (DCVIS.BrojDokumenta)
                sqlCmd.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = (DCVIS.RedniBroj)
                sqlCmd.Parameters.Add("@RUBSB2", SqlDbType.NVarChar).Value = (DCVIS.RUBSB2)
                ' RUBNP1 to RUBNP3 are the only Int fields of a detail row.
                sqlCmd.Parameters.Add("@RUBNP1", SqlDbType.Int).Value = (DCVIS.RUBNP1)
                sqlCmd.Parameters.Add("@RUBNP2", SqlDbType.Int).Value = (DCVIS.RUBNP2)
                sqlCmd.Parameters.Add("@RUBNP3", SqlDbType.Int).Value = (DCVIS.RUBNP3)
                ' Every amount in the RUB11 to RUB24 groups is sent as Money. The only exceptions
                ' are the text fields RUB17P1 and RUB21N1.
                sqlCmd.Parameters.Add("@RUB11A1", SqlDbType.Money).Value = (DCVIS.RUB11A1)
                sqlCmd.Parameters.Add("@RUB11A2", SqlDbType.Money).Value = (DCVIS.RUB11A2)
                sqlCmd.Parameters.Add("@RUB11A3", SqlDbType.Money).Value = (DCVIS.RUB11A3)
                sqlCmd.Parameters.Add("@RUB11B1", SqlDbType.Money).Value = (DCVIS.RUB11B1)
                sqlCmd.Parameters.Add("@RUB11B2", SqlDbType.Money).Value = (DCVIS.RUB11B2)
                sqlCmd.Parameters.Add("@RUB11B3", SqlDbType.Money).Value = (DCVIS.RUB11B3)
                sqlCmd.Parameters.Add("@RUB11C1", SqlDbType.Money).Value = (DCVIS.RUB11C1)
                sqlCmd.Parameters.Add("@RUB11C2", SqlDbType.Money).Value = (DCVIS.RUB11C2)
                sqlCmd.Parameters.Add("@RUB11C3", SqlDbType.Money).Value = (DCVIS.RUB11C3)
                sqlCmd.Parameters.Add("@RUB12P1", SqlDbType.Money).Value = (DCVIS.RUB12P1)
                sqlCmd.Parameters.Add("@RUB12P2", SqlDbType.Money).Value = (DCVIS.RUB12P2)
                sqlCmd.Parameters.Add("@RUB12P3", SqlDbType.Money).Value = (DCVIS.RUB12P3)
                sqlCmd.Parameters.Add("@RUB13A1", SqlDbType.Money).Value = (DCVIS.RUB13A1)
                sqlCmd.Parameters.Add("@RUB13A2", SqlDbType.Money).Value = (DCVIS.RUB13A2)
                sqlCmd.Parameters.Add("@RUB13A3", SqlDbType.Money).Value = (DCVIS.RUB13A3)
                sqlCmd.Parameters.Add("@RUB13B1", SqlDbType.Money).Value = (DCVIS.RUB13B1)
                sqlCmd.Parameters.Add("@RUB13B2", SqlDbType.Money).Value = (DCVIS.RUB13B2)
                sqlCmd.Parameters.Add("@RUB13B3", SqlDbType.Money).Value = (DCVIS.RUB13B3)
                sqlCmd.Parameters.Add("@RUB13C1", SqlDbType.Money).Value = (DCVIS.RUB13C1)
                sqlCmd.Parameters.Add("@RUB13C2", SqlDbType.Money).Value = (DCVIS.RUB13C2)
                sqlCmd.Parameters.Add("@RUB13C3", SqlDbType.Money).Value = (DCVIS.RUB13C3)
                sqlCmd.Parameters.Add("@RUB14A1", SqlDbType.Money).Value = (DCVIS.RUB14A1)
                sqlCmd.Parameters.Add("@RUB14A2", SqlDbType.Money).Value = (DCVIS.RUB14A2)
                sqlCmd.Parameters.Add("@RUB14A3", SqlDbType.Money).Value = (DCVIS.RUB14A3)
                sqlCmd.Parameters.Add("@RUB14B1", SqlDbType.Money).Value = (DCVIS.RUB14B1)
                sqlCmd.Parameters.Add("@RUB14B2", SqlDbType.Money).Value = (DCVIS.RUB14B2)
                sqlCmd.Parameters.Add("@RUB14B3", SqlDbType.Money).Value = (DCVIS.RUB14B3)
                sqlCmd.Parameters.Add("@RUB14C1", SqlDbType.Money).Value = (DCVIS.RUB14C1)
                sqlCmd.Parameters.Add("@RUB14C2", SqlDbType.Money).Value = (DCVIS.RUB14C2)
                sqlCmd.Parameters.Add("@RUB14C3", SqlDbType.Money).Value = (DCVIS.RUB14C3)
                sqlCmd.Parameters.Add("@RUB14D1", SqlDbType.Money).Value = (DCVIS.RUB14D1)
                sqlCmd.Parameters.Add("@RUB14D2", SqlDbType.Money).Value = (DCVIS.RUB14D2)
                sqlCmd.Parameters.Add("@RUB14D3", SqlDbType.Money).Value = (DCVIS.RUB14D3)
                sqlCmd.Parameters.Add("@RUB15P1", SqlDbType.Money).Value = (DCVIS.RUB15P1)
                sqlCmd.Parameters.Add("@RUB15P2", SqlDbType.Money).Value = (DCVIS.RUB15P2)
                sqlCmd.Parameters.Add("@RUB15P3", SqlDbType.Money).Value = (DCVIS.RUB15P3)
                sqlCmd.Parameters.Add("@RUB16P1", SqlDbType.Money).Value = (DCVIS.RUB16P1)
                sqlCmd.Parameters.Add("@RUB16P2", SqlDbType.Money).Value = (DCVIS.RUB16P2)
                sqlCmd.Parameters.Add("@RUB16P3", SqlDbType.Money).Value = (DCVIS.RUB16P3)
                ' RUB17P1 is text sent as NVarChar among the Money parts of the RUB17 group.
                sqlCmd.Parameters.Add("@RUB17P1", SqlDbType.NVarChar).Value = (DCVIS.RUB17P1)
                sqlCmd.Parameters.Add("@RUB17A1", SqlDbType.Money).Value = (DCVIS.RUB17A1)
                sqlCmd.Parameters.Add("@RUB17A2", SqlDbType.Money).Value = (DCVIS.RUB17A2)
                sqlCmd.Parameters.Add("@RUB17A3", SqlDbType.Money).Value = (DCVIS.RUB17A3)
                sqlCmd.Parameters.Add("@RUB17B1", SqlDbType.Money).Value = (DCVIS.RUB17B1)
                sqlCmd.Parameters.Add("@RUB17B2", SqlDbType.Money).Value = (DCVIS.RUB17B2)
                sqlCmd.Parameters.Add("@RUB17B3", SqlDbType.Money).Value = (DCVIS.RUB17B3)
                sqlCmd.Parameters.Add("@RUB17C1", SqlDbType.Money).Value = (DCVIS.RUB17C1)
                sqlCmd.Parameters.Add("@RUB17C2", SqlDbType.Money).Value = (DCVIS.RUB17C2)
                sqlCmd.Parameters.Add("@RUB17C3", SqlDbType.Money).Value = (DCVIS.RUB17C3)
                sqlCmd.Parameters.Add("@RUB18P1", SqlDbType.Money).Value = (DCVIS.RUB18P1)
                sqlCmd.Parameters.Add("@RUB18P2", SqlDbType.Money).Value = (DCVIS.RUB18P2)
                sqlCmd.Parameters.Add("@RUB18P3", SqlDbType.Money).Value = (DCVIS.RUB18P3)
                sqlCmd.Parameters.Add("@RUB19P1", SqlDbType.Money).Value = (DCVIS.RUB19P1)
                sqlCmd.Parameters.Add("@RUB19P2", SqlDbType.Money).Value = (DCVIS.RUB19P2)
                sqlCmd.Parameters.Add("@RUB19P3", SqlDbType.Money).Value = (DCVIS.RUB19P3)
                sqlCmd.Parameters.Add("@RUB20P1", SqlDbType.Money).Value = (DCVIS.RUB20P1)
                sqlCmd.Parameters.Add("@RUB20P2", SqlDbType.Money).Value = (DCVIS.RUB20P2)
                sqlCmd.Parameters.Add("@RUB20P3", SqlDbType.Money).Value = (DCVIS.RUB20P3)
                ' RUB21N1 is the text field of the RUB21 group. Its three numbered parts that
                ' follow are Money.
                sqlCmd.Parameters.Add("@RUB21N1", SqlDbType.NVarChar).Value = (DCVIS.RUB21N1)
                sqlCmd.Parameters.Add("@RUB21P1", SqlDbType.Money).Value = (DCVIS.RUB21P1)
                sqlCmd.Parameters.Add("@RUB21P2", SqlDbType.Money).Value = (DCVIS.RUB21P2)
                sqlCmd.Parameters.Add("@RUB21P3", SqlDbType.Money).Value = (DCVIS.RUB21P3)
                sqlCmd.Parameters.Add("@RUB22P1", SqlDbType.Money).Value = (DCVIS.RUB22P1)
                sqlCmd.Parameters.Add("@RUB22P2", SqlDbType.Money).Value = (DCVIS.RUB22P2)
                sqlCmd.Parameters.Add("@RUB22P3", SqlDbType.Money).Value = (DCVIS.RUB22P3)
                sqlCmd.Parameters.Add("@RUB23P1", SqlDbType.Money).Value = (DCVIS.RUB23P1)
                sqlCmd.Parameters.Add("@RUB23P2", SqlDbType.Money).Value = (DCVIS.RUB23P2)
                sqlCmd.Parameters.Add("@RUB23P3", SqlDbType.Money).Value = (DCVIS.RUB23P3)
                sqlCmd.Parameters.Add("@RUB24P1", SqlDbType.Money).Value = (DCVIS.RUB24P1)
                sqlCmd.Parameters.Add("@RUB24P2", SqlDbType.Money).Value = (DCVIS.RUB24P2)
                sqlCmd.Parameters.Add("@RUB24P3", SqlDbType.Money).Value = (DCVIS.RUB24P3)

                ' The last three detail fields go as NVarChar text, not as Money like the amounts
                ' above.
                sqlCmd.Parameters.Add("@RUBRedniBroj", SqlDbType.NVarChar).Value = (DCVIS.RUBRedniBroj)
                sqlCmd.Parameters.Add("@RUBIznosValuta", SqlDbType.NVarChar).Value = (DCVIS.RUBIznosValuta)
                sqlCmd.Parameters.Add("@RUBKursValuta", SqlDbType.NVarChar).Value = (DCVIS.RUBKursValuta)
                ' One call per detail row, in dataset order, across all DCV documents in the
                ' dataset.
                sqlCmd.ExecuteNonQuery()
            Next

            ' Commit makes every insert, flag update and DCVBIS trim visible to other connections
            ' at once. Until then, ReadCommitted readers elsewhere do not see them. If Commit
            ' itself throws, the Catch block attempts the rollback.
            sqlTran.Commit()
        Catch ex As Exception
            ' sqlTran is still Nothing when the failure happened before BeginTransaction, for
            ' example while building header parameters or opening the connection, and then there
            ' is nothing to roll back.
            If sqlTran IsNot Nothing Then
                ' If the server has already ended the transaction or the connection broke,
                ' Rollback itself can throw, and that exception leaves the method in place of the
                ' original one.
                sqlTran.Rollback()
            End If
            ' Callers receive a plain Exception carrying only the message. The SqlException type,
            ' its error number and the original stack trace do not reach them.
            Throw New Exception(ex.Message)
        Finally
            ' Runs on success and failure alike, and closing a connection that never opened is
            ' allowed.
            sqlCmd.Dispose()
            ' SqlClient pools connections by default, so Close hands the underlying connection
            ' back to the pool rather than ending it.
            sqlConn.Close()
            ' Dispose after Close only releases the connection object. Calling both in this order
            ' runs without error on success and failure alike.
            sqlConn.Dispose()
        End Try


    End Sub



End Class
