Imports System.Data.SqlClient
Imports Logistic.Documents
Imports Logistic.General

Partial Public Class clsERPData

#Region "PRIVATES"

    ''' <summary>
    ''' Writes one edited declaration and all of its child lists on a single connection inside one
    ''' transaction, so either every statement below takes effect or none does. Only the first row
    ''' of the Deklaracija table is read as the header, and further rows are ignored. An empty
    ''' header table throws before any connection is opened, and nothing is written.
    ''' </summary>
    Private Sub AzurirajDeklaraciju(ByVal Deklaracija As DSDeklaracijaERP)

        ' The connection object is only constructed here and stays closed until every header
        ' parameter has been built. All statements in this method run on this one connection. That
        ' is what lets a single transaction cover the header, each child list and the shipment
        ' flag updates. The Finally block closes and disposes it on every path.
        Dim _Connection As New SqlClient.SqlConnection(GeneralFunctions.ConnString)
        ' One SqlCommand carries every statement in the method. Each block overwrites CommandType,
        ' CommandText and the parameter collection before it executes. A new block therefore has
        ' to set all three itself and must not rely on what the previous block left behind.
        Dim _Command As New SqlClient.SqlCommand
        _Command.CommandType = CommandType.StoredProcedure
        ' The header procedure is called by name. The command type is StoredProcedure, so
        ' SqlClient sends the parameters below by name rather than by position. The name here and
        ' each parameter name must match the procedure's declaration exactly.
        _Command.CommandText = "usp_UpdateDeklaracija"

        'SqlTransaction
        Dim _Transaction As SqlClient.SqlTransaction

        'Izmena
        Dim _Izmena As Byte()
        Dim _Param As SqlClient.SqlParameter
        ' Everything from reading the header row to the commit sits inside this Try. An exception
        ' from the dataset, from Open or from the server all lands in the one Catch below. That
        ' Catch rolls back if a transaction had started, then rethrows.
        Try
            'Update dele Deklaracije
            _Command.Parameters.Clear()
            ' VarChar parameters carry only characters of the database code page, and other
            ' characters do not arrive unchanged. NVarChar parameters keep full Unicode.
            _Command.Parameters.Add("@BrojDeklaracije", SqlDbType.VarChar).Value = Deklaracija.Deklaracija(0).BrojDokumenta
            ' OrgJedID and KorisnikID are sent as VarChar for the header. The shipment and DCV
            ' procedures receive columns of the same names as NVarChar. Nothing shares these
            ' definitions, so a type change has to be made separately at each call.
            _Command.Parameters.Add("@OrgJedID", SqlDbType.VarChar).Value = Deklaracija.Deklaracija(0).OrgJedID
            _Command.Parameters.Add("@KorisnikID", SqlDbType.VarChar).Value = Deklaracija.Deklaracija(0).KorisnikID
            _Command.Parameters.Add("@Pozicija", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).Pozicija
            _Command.Parameters.Add("@Opis", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).Opis
            ' The document type is fixed to the declaration value here rather than read from the
            ' row. Shipment and DCV rows, by contrast, send their own TipDokumenta.
            _Command.Parameters.Add("@TipDokumenta", SqlDbType.Int).Value = TipDokumenta.Deklaracija
            ' VrstaDokumentaID goes to the header procedure as VarChar, but as Int in the shipment
            ' and DCV loops. In those loops a value that cannot convert to an integer fails the
            ' call and rolls back the whole save. Here it is passed as text.
            _Command.Parameters.Add("@VrstaDokumentaID", SqlDbType.VarChar).Value = Deklaracija.Deklaracija(0).VrstaDokumentaID
            ' Postupak has the same split: VarChar for the header and Int for shipment and DCV
            ' rows. A value must therefore convert to an integer wherever it is saved through
            ' those loops.
            _Command.Parameters.Add("@Postupak", SqlDbType.VarChar).Value = Deklaracija.Deklaracija(0).Postupak
            _Command.Parameters.Add("@Napomena", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).Napomena
            ' The header's own SpisakPosiljke flag is written here from the row. A shipment row
            ' later in this method may name this same declaration as its original document. In
            ' that case the flag UPDATE in the shipment loop runs afterwards in the same
            ' transaction, and the stored flag ends at 1 whatever value is sent here.
            _Command.Parameters.Add("@SpisakPosiljke", SqlDbType.Bit).Value = Deklaracija.Deklaracija(0).SpisakPosiljke
            _Command.Parameters.Add("@RUB1P1", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB1P1
            _Command.Parameters.Add("@RUB1P2", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB1P2
            _Command.Parameters.Add("@RUB1P3", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB1P3
            _Command.Parameters.Add("@RUB2P1", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB2P1
            _Command.Parameters.Add("@RUB2P2", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB2P2
            _Command.Parameters.Add("@RUB2P3", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB2P3
            _Command.Parameters.Add("@RUB2P4", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB2P4
            _Command.Parameters.Add("@RUB2P5", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB2P5
            ' RUB3P1, RUB3P2, RUB5P1 and RUB6P1 are the header's Int fields. Each row value must
            ' convert to a 32-bit integer. Otherwise ExecuteNonQuery fails, and the Catch rolls
            ' back everything, because nothing has been committed yet.
            _Command.Parameters.Add("@RUB3P1", SqlDbType.Int).Value = Deklaracija.Deklaracija(0).RUB3P1
            _Command.Parameters.Add("@RUB3P2", SqlDbType.Int).Value = Deklaracija.Deklaracija(0).RUB3P2
            _Command.Parameters.Add("@RUB4P1", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB4P1
            _Command.Parameters.Add("@RUB5P1", SqlDbType.Int).Value = Deklaracija.Deklaracija(0).RUB5P1
            _Command.Parameters.Add("@RUB6P1", SqlDbType.Int).Value = Deklaracija.Deklaracija(0).RUB6P1
            _Command.Parameters.Add("@RUB7P1", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB7P1
            _Command.Parameters.Add("@RUB7P2", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB7P2
            _Command.Parameters.Add("@RUB8P1", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB8P1
            _Command.Parameters.Add("@RUB8P2", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB8P2
            _Command.Parameters.Add("@RUB8P3", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB8P3
            _Command.Parameters.Add("@RUB8P4", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB8P4
            _Command.Parameters.Add("@RUB8P5", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB8P5
            _Command.Parameters.Add("@RUB9P1", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB9P1
            _Command.Parameters.Add("@RUB10P1", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB10P1
            _Command.Parameters.Add("@RUB10P2", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB10P2
            _Command.Parameters.Add("@RUB11P1", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB11P1
            _Command.Parameters.Add("@RUB12P1", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB12P1
            _Command.Parameters.Add("@RUB13P1", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB13P1
            _Command.Parameters.Add("@RUB14P1", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB14P1
            _Command.Parameters.Add("@RUB14P2", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB14P2
            _Command.Parameters.Add("@RUB14P3", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB14P3
            _Command.Parameters.Add("@RUB14P4", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB14P4
            _Command.Parameters.Add("@RUB14P5", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB14P5
            _Command.Parameters.Add("@RUB14PP", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB14PP
            _Command.Parameters.Add("@RUB15P1", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB15P1
            _Command.Parameters.Add("@RUB15P2", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB15P2
            _Command.Parameters.Add("@RUB15P3", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB15P3
            _Command.Parameters.Add("@RUB16P1", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB16P1
            _Command.Parameters.Add("@RUB16P2", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB16P2
            _Command.Parameters.Add("@RUB17P1", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB17P1
            _Command.Parameters.Add("@RUB17P2", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB17P2
            _Command.Parameters.Add("@RUB17P3", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB17P3
            _Command.Parameters.Add("@RUB18P1", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB18P1
            _Command.Parameters.Add("@RUB18P2", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB18P2
            _Command.Parameters.Add("@RUB18P3", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB18P3
            ' TinyInt holds 0 to 255. A value outside that range fails when the command runs and
            ' rolls back the whole save.
            _Command.Parameters.Add("@RUB19P1", SqlDbType.TinyInt).Value = Deklaracija.Deklaracija(0).RUB19P1
            _Command.Parameters.Add("@RUB20P1", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB20P1
            _Command.Parameters.Add("@RUB20P2", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB20P2
            _Command.Parameters.Add("@RUB20P3", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB20P3
            _Command.Parameters.Add("@RUB21P1", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB21P1
            _Command.Parameters.Add("@RUB21P2", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB21P2
            _Command.Parameters.Add("@RUB21P3", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB21P3
            _Command.Parameters.Add("@RUB22P1", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB22P1
            ' RUB22P2, sent as Money, and RUB23P1, sent as Decimal, are the only non-integer
            ' numeric fields of the header. All other header boxes apart from the Int, TinyInt and
            ' Bit ones travel as text.
            _Command.Parameters.Add("@RUB22P2", SqlDbType.Money).Value = Deklaracija.Deklaracija(0).RUB22P2
            _Command.Parameters.Add("@RUB23P1", SqlDbType.Decimal).Value = Deklaracija.Deklaracija(0).RUB23P1
            _Command.Parameters.Add("@RUB24P1", SqlDbType.VarChar).Value = Deklaracija.Deklaracija(0).RUB24P1
            _Command.Parameters.Add("@RUB24P2", SqlDbType.VarChar).Value = Deklaracija.Deklaracija(0).RUB24P2
            _Command.Parameters.Add("@RUB25P1", SqlDbType.VarChar).Value = Deklaracija.Deklaracija(0).RUB25P1
            _Command.Parameters.Add("@RUB26P1", SqlDbType.VarChar).Value = Deklaracija.Deklaracija(0).RUB26P1
            _Command.Parameters.Add("@RUB27P1", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB27P1
            _Command.Parameters.Add("@RUB28P1", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB28P1
            _Command.Parameters.Add("@RUB28P2", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB28P2
            _Command.Parameters.Add("@RUB29P1", SqlDbType.VarChar).Value = Deklaracija.Deklaracija(0).RUB29P1
            _Command.Parameters.Add("@RUB30P1", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB30P1
            _Command.Parameters.Add("@RUB48P1", SqlDbType.VarChar).Value = Deklaracija.Deklaracija(0).RUB48P1
            _Command.Parameters.Add("@RUB48P2", SqlDbType.VarChar).Value = Deklaracija.Deklaracija(0).RUB48P2
            _Command.Parameters.Add("@RUB48P3", SqlDbType.VarChar).Value = Deklaracija.Deklaracija(0).RUB48P3
            _Command.Parameters.Add("@RUB48P4", SqlDbType.VarChar).Value = Deklaracija.Deklaracija(0).RUB48P4
            _Command.Parameters.Add("@RUB48P5", SqlDbType.VarChar).Value = Deklaracija.Deklaracija(0).RUB48P5
            _Command.Parameters.Add("@RUB49P1", SqlDbType.VarChar).Value = Deklaracija.Deklaracija(0).RUB49P1
            _Command.Parameters.Add("@RUB49P2", SqlDbType.VarChar).Value = Deklaracija.Deklaracija(0).RUB49P2
            _Command.Parameters.Add("@RUB49P3", SqlDbType.VarChar).Value = Deklaracija.Deklaracija(0).RUB49P3
            _Command.Parameters.Add("@RUB49P4", SqlDbType.VarChar).Value = Deklaracija.Deklaracija(0).RUB49P4
            _Command.Parameters.Add("@RUB50P1", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB50P1
            _Command.Parameters.Add("@RUB50P2", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB50P2
            _Command.Parameters.Add("@RUB50P3", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB50P3
            _Command.Parameters.Add("@RUB50P4", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB50P4
            _Command.Parameters.Add("@RUB50P5", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB50P5
            _Command.Parameters.Add("@RUB50P6", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB50P6
            _Command.Parameters.Add("@RUB51P1", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB51P1
            _Command.Parameters.Add("@RUB51P2", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB51P2
            _Command.Parameters.Add("@RUB51P3", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB51P3
            _Command.Parameters.Add("@RUB51P4", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB51P4
            _Command.Parameters.Add("@RUB51P5", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB51P5
            _Command.Parameters.Add("@RUB51P6", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB51P6
            _Command.Parameters.Add("@RUB52P1", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB52P1
            _Command.Parameters.Add("@RUB52P2", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB52P2
            _Command.Parameters.Add("@RUB52P3", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB52P3
            _Command.Parameters.Add("@RUB52P4", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB52P4
            _Command.Parameters.Add("@RUB53P1", SqlDbType.VarChar).Value = Deklaracija.Deklaracija(0).RUB53P1
            _Command.Parameters.Add("@RUB54P1", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB54P1
            _Command.Parameters.Add("@RUB54P2", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB54P2
            _Command.Parameters.Add("@RUB54P3", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB54P3
            _Command.Parameters.Add("@RUB54P4", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUB54P4
            ' In several boxes the parts differ in type: RUBAP2 and RUBCP2 are VarChar beside
            ' NVarChar neighbours, and RUBDJP3 is an Int among NVarChar fields. A change to one
            ' part of a box must be checked against the procedure for that part alone.
            _Command.Parameters.Add("@RUBAP1", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUBAP1
            _Command.Parameters.Add("@RUBAP2", SqlDbType.VarChar).Value = Deklaracija.Deklaracija(0).RUBAP2
            _Command.Parameters.Add("@RUBAP3", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUBAP3
            _Command.Parameters.Add("@RUBCP1", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUBCP1
            _Command.Parameters.Add("@RUBCP2", SqlDbType.VarChar).Value = Deklaracija.Deklaracija(0).RUBCP2
            _Command.Parameters.Add("@RUBCP3", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUBCP3
            _Command.Parameters.Add("@RUBDJP1", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUBDJP1
            _Command.Parameters.Add("@RUBDJP2", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUBDJP2
            _Command.Parameters.Add("@RUBDJP3", SqlDbType.Int).Value = Deklaracija.Deklaracija(0).RUBDJP3
            _Command.Parameters.Add("@RUBDJP4", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUBDJP4
            _Command.Parameters.Add("@RUBDJP5", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUBDJP5
            ' RUBBP1 is the last header field. The timestamp parameter is appended after it.
            ' Binding is by name, so the position of @Izmena in the collection has no effect on
            ' the call.
            _Command.Parameters.Add("@RUBBP1", SqlDbType.NVarChar).Value = Deklaracija.Deklaracija(0).RUBBP1

            ' _Izmena starts as a one-element array. After the header call it is replaced by
            ' whatever the procedure returns through @Izmena. If the call throws, that read never
            ' runs and the array is left as allocated here.
            ReDim _Izmena(0)
            ' The row's timestamp goes in and the procedure's value comes back out through the
            ' same parameter. That is why it is held in _Param rather than added inline.
            _Param = New SqlClient.SqlParameter("@Izmena", SqlDbType.Timestamp)
            _Param.Direction = ParameterDirection.InputOutput
            ' The value comes from the Izmena column of the first header row. SqlClient carries a
            ' Timestamp parameter as a byte array in both directions.
            _Param.Value = Deklaracija.Deklaracija(0).Izmena
            _Command.Parameters.Add(_Param)

            ' The connection is opened only after every header parameter is built. A failure while
            ' reading the header row therefore leaves no open connection and no transaction to
            ' undo.
            _Connection.Open()
            ' From here on the command stays bound to this connection for every later statement.
            ' The assignment inside the DCV loop points it at the same object again and does not
            ' change where statements run.
            _Command.Connection = _Connection
            ' BeginTransaction without an argument uses the default isolation level. The
            ' transaction stays open across every statement below. Locks taken by the updates,
            ' deletes and inserts are therefore held until the commit or the rollback at the end.
            _Transaction = _Connection.BeginTransaction
            ' The one command object is reused for every statement that follows, so this single
            ' assignment enlists all of them in the transaction. SqlClient refuses to run a
            ' command on this connection without its transaction while that transaction is
            ' pending, so any new SqlCommand added to this method must be given _Transaction too.
            _Command.Transaction = _Transaction
            ' The header procedure runs first. If it raises an error, control jumps straight to
            ' the Catch, and none of the child lists below has been touched.
            _Command.ExecuteNonQuery()
            ' Output parameter values are filled in only after ExecuteNonQuery has returned, so
            ' this read has to follow the call.
            _Izmena = _Param.Value

            ' Switching to Text lets the trimming DELETE be sent as plain SQL. The statement still
            ' uses parameters, so the declaration number is never spliced into the SQL text.
            _Command.CommandType = CommandType.Text
            ' Goods items are numbered 1 to Count, and every stored item numbered above the new
            ' count is deleted here. For example, five stored items and three in the dataset
            ' deletes numbers 4 and 5. With an empty list Count is 0, so every item of the
            ' declaration goes. The rule holds only while the dataset rows are numbered 1 to Count
            ' without gaps.
            _Command.CommandText = "DELETE DeklaracijaNaimenovanje WHERE BrojDeklaracije=@BrojDeklaracije AND RedniBroj>@RedniBroj"
            ' Clearing drops all of the header's parameters, including @Izmena. Only the two names
            ' used in this DELETE are sent with it.
            _Command.Parameters.Clear()
            ' The trimming DELETE is keyed by the header row's document number. The item loop
            ' below keys each update by the item row's own BrojDeklaracije. The two agree only
            ' when every item row carries the header's number.
            _Command.Parameters.Add("@BrojDeklaracije", SqlDbType.VarChar).Value = Deklaracija.Deklaracija(0).BrojDokumenta
            _Command.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = Deklaracija.DeklaracijaNaimenovanje.Count
            ' The trim runs before the item loop. The stored items numbered 1 to Count therefore
            ' remain in place for the procedure calls that follow, and only the surplus above
            ' Count is gone.
            _Command.ExecuteNonQuery()
            'Update dele NAIMENOVANJE
            For Each _Naimenovanje As DSDeklaracijaERP.DeklaracijaNaimenovanjeRow In Deklaracija.DeklaracijaNaimenovanje

                ' CommandType and CommandText are reset on every pass because the previous pass
                ' left the command set to a text DELETE.
                _Command.CommandType = CommandType.StoredProcedure
                _Command.CommandText = "usp_UpdateNaimenovanje"
                ' Parameters are cleared before each reuse of the command. A stored procedure call
                ' fails on any parameter it does not declare, and a leftover value would otherwise
                ' be sent under its old name.
                _Command.Parameters.Clear()
                ' BrojDeklaracije and RedniBroj come from the item row, not from the header. A row
                ' with RedniBroj 2 is therefore sent to the procedure as item 2 of whatever
                ' declaration its own BrojDeklaracije names.
                _Command.Parameters.Add("@BrojDeklaracije", SqlDbType.VarChar).Value = _Naimenovanje.BrojDeklaracije
                _Command.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = _Naimenovanje.RedniBroj
                _Command.Parameters.Add("@StopaCarine", SqlDbType.Money).Value = _Naimenovanje.StopaCarine
                _Command.Parameters.Add("@StopaPoreza", SqlDbType.Money).Value = _Naimenovanje.StopaPoreza
                _Command.Parameters.Add("@SifraAkciza", SqlDbType.VarChar).Value = _Naimenovanje.SifraAkciza
                _Command.Parameters.Add("@RUB31P1", SqlDbType.Int).Value = _Naimenovanje.RUB31P1
                _Command.Parameters.Add("@RUB31P2", SqlDbType.NVarChar).Value = _Naimenovanje.RUB31P2
                ' RUB31P3, RUB31P4 and RUB44P1 are sent as NText. They are the only parameters of
                ' that type in this method; every other text field of the item is NVarChar or
                ' VarChar.
                _Command.Parameters.Add("@RUB31P3", SqlDbType.NText).Value = _Naimenovanje.RUB31P3
                _Command.Parameters.Add("@RUB31P4", SqlDbType.NText).Value = _Naimenovanje.RUB31P4
                _Command.Parameters.Add("@RUB33P1", SqlDbType.VarChar).Value = _Naimenovanje.RUB33P1
                _Command.Parameters.Add("@RUB33P2", SqlDbType.VarChar).Value = _Naimenovanje.RUB33P2
                _Command.Parameters.Add("@RUB33P3", SqlDbType.VarChar).Value = _Naimenovanje.RUB33P3
                _Command.Parameters.Add("@RUB33P4I", SqlDbType.VarChar).Value = _Naimenovanje.RUB33P4I
                _Command.Parameters.Add("@RUB33P4II", SqlDbType.VarChar).Value = _Naimenovanje.RUB33P4II
                _Command.Parameters.Add("@RUB33P5I", SqlDbType.VarChar).Value = _Naimenovanje.RUB33P5I
                _Command.Parameters.Add("@RUB33P5II", SqlDbType.VarChar).Value = _Naimenovanje.RUB33P5II
                _Command.Parameters.Add("@RUB34P1", SqlDbType.NVarChar).Value = _Naimenovanje.RUB34P1
                _Command.Parameters.Add("@RUB35P1", SqlDbType.Decimal).Value = _Naimenovanje.RUB35P1
                _Command.Parameters.Add("@RUB36P1", SqlDbType.NVarChar).Value = _Naimenovanje.RUB36P1
                _Command.Parameters.Add("@RUB37P1I", SqlDbType.NVarChar).Value = _Naimenovanje.RUB37P1I
                _Command.Parameters.Add("@RUB37P1II", SqlDbType.NVarChar).Value = _Naimenovanje.RUB37P1II
                _Command.Parameters.Add("@RUB37P2", SqlDbType.NVarChar).Value = _Naimenovanje.RUB37P2
                _Command.Parameters.Add("@RUB38P1", SqlDbType.Decimal).Value = _Naimenovanje.RUB38P1
                _Command.Parameters.Add("@RUB39P1", SqlDbType.NVarChar).Value = _Naimenovanje.RUB39P1
                _Command.Parameters.Add("@RUB39P2", SqlDbType.NVarChar).Value = _Naimenovanje.RUB39P2
                _Command.Parameters.Add("@RUB40P1", SqlDbType.VarChar).Value = _Naimenovanje.RUB40P1
                _Command.Parameters.Add("@RUB40P2", SqlDbType.VarChar).Value = _Naimenovanje.RUB40P2
                _Command.Parameters.Add("@RUB40P3", SqlDbType.VarChar).Value = _Naimenovanje.RUB40P3
                _Command.Parameters.Add("@RUB40P4", SqlDbType.VarChar).Value = _Naimenovanje.RUB40P4
                _Command.Parameters.Add("@RUB40P5", SqlDbType.Int).Value = _Naimenovanje.RUB40P5
                _Command.Parameters.Add("@RUB41P1", SqlDbType.Decimal).Value = _Naimenovanje.RUB41P1
                _Command.Parameters.Add("@RUB42P1", SqlDbType.Decimal).Value = _Naimenovanje.RUB42P1
                _Command.Parameters.Add("@RUB43P1", SqlDbType.Int).Value = _Naimenovanje.RUB43P1
                _Command.Parameters.Add("@RUB44P1", SqlDbType.NText).Value = _Naimenovanje.RUB44P1
                _Command.Parameters.Add("@RUB45P1", SqlDbType.Decimal).Value = _Naimenovanje.RUB45P1
                _Command.Parameters.Add("@RUB46P1", SqlDbType.Decimal).Value = _Naimenovanje.RUB46P1
                _Command.Parameters.Add("@RUB47P1", SqlDbType.VarChar).Value = _Naimenovanje.RUB47P1
                ' The item is saved before its specification and attachment rows are cleared. Any
                ' failure here therefore stops before either delete for this item runs.
                _Command.ExecuteNonQuery()

                'Brisanje specifikacije isprava
                _Command.CommandType = CommandType.Text
                ' Specification rows of this item are cleared here and rebuilt from the dataset by
                ' the specification loop further down. The placeholder in this SQL and the
                ' parameter name added just below must stay spelled identically, or SQL Server
                ' reports an undeclared variable.
                _Command.CommandText = "DELETE SpecifikacijaIsprava WHERE BrojDeklaracije=@BrojDeklaracije AND RBNaimenovanje=@RBNaimenvoanje"
                ' This delete reaches only items that are still in the dataset. Specification rows
                ' of item numbers removed by the trimming DELETE before the loop are not matched
                ' by this statement, because no pass of the loop runs for those numbers.
                _Command.Parameters.Clear()
                _Command.Parameters.Add("@BrojDeklaracije", SqlDbType.VarChar).Value = _Naimenovanje.BrojDeklaracije
                ' The value is the item's RedniBroj. It is compared with the RBNaimenovanje column
                ' of the specification table.
                _Command.Parameters.Add("@RBNaimenvoanje", SqlDbType.Int).Value = _Naimenovanje.RedniBroj
                _Command.ExecuteNonQuery()

                'Update dele PRILOZENE ISPRAVE
                _Command.CommandType = CommandType.Text
                ' Attached documents follow the same pattern: they are deleted per item so the
                ' insert loop below can add the current set without duplicates. Moving these
                ' deletes after that loop would wipe the rows just written.
                _Command.CommandText = "DELETE NaimPrilozeneIsprave WHERE BrojDeklaracije=@BrojDeklaracije AND NaimRBr=@NaimRBr"
                _Command.Parameters.Clear()
                _Command.Parameters.Add("@BrojDeklaracije", SqlDbType.VarChar).Value = _Naimenovanje.BrojDeklaracije
                ' Attachment rows are matched by NaimRBr, whereas specification rows are matched
                ' by RBNaimenovanje. Both are compared with the same item RedniBroj.
                _Command.Parameters.Add("@NaimRBr", SqlDbType.Int).Value = _Naimenovanje.RedniBroj
                ' For example, the pass for item 2 removes every attached document whose NaimRBr
                ' is 2. It leaves those of items 1 and 3 until their own passes.
                _Command.ExecuteNonQuery()
            Next

            'snimanje obracuna dazbina
            For Each _ObracunDazbina As DSDeklaracijaERP.DeklaracijaObracunRow In Deklaracija.DeklaracijaObracun

                _Command.CommandType = CommandType.StoredProcedure
                _Command.CommandText = "usp_UpdateObracunDazbina"
                _Command.Parameters.Clear()
                _Command.Parameters.Add("@BrojDeklaracije", SqlDbType.VarChar).Value = _ObracunDazbina.BrojDeklaracije
                _Command.Parameters.Add("@NaimRBr", SqlDbType.Int).Value = _ObracunDazbina.NaimRbr
                _Command.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = _ObracunDazbina.RedniBroj
                _Command.Parameters.Add("@Vrsta", SqlDbType.VarChar).Value = _ObracunDazbina.Vrsta
                ' Osnovica, Stopa and Iznos are passed as VarChar, so the procedure receives them
                ' as text. Any conversion to numbers happens on the server side.
                _Command.Parameters.Add("@Osnovica", SqlDbType.VarChar).Value = _ObracunDazbina.Osnovica
                _Command.Parameters.Add("@Stopa", SqlDbType.VarChar).Value = _ObracunDazbina.Stopa
                _Command.Parameters.Add("@Iznos", SqlDbType.VarChar).Value = _ObracunDazbina.Iznos
                _Command.Parameters.Add("@NacinPlacanja", SqlDbType.VarChar).Value = _ObracunDazbina.NacinPlacanja
                _Command.ExecuteNonQuery()
            Next

            'snimanje prilozenih isprava
            For Each _NaimPrilozeneIsprave As DSDeklaracijaERP.NaimPrilozeneIspraveRow In Deklaracija.NaimPrilozeneIsprave
                ' Rows are inserted, not updated. This relies on the per-item delete above having
                ' already removed the previous set for every item in the dataset.
                _Command.CommandType = CommandType.StoredProcedure
                _Command.CommandText = "usp_InsertPrilozenaIsprava"
                _Command.Parameters.Clear()
                ' Every row of the attachment table is inserted. Two dataset rows with the same
                ' declaration number, NaimRBr and RedniBroj reach the procedure twice; nothing on
                ' the client side filters duplicates.
                _Command.Parameters.Add("@BrojDeklaracije", SqlDbType.VarChar).Value = _NaimPrilozeneIsprave.BrojDeklaracije
                _Command.Parameters.Add("@NaimRBr", SqlDbType.Int).Value = _NaimPrilozeneIsprave.NaimRBr
                _Command.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = _NaimPrilozeneIsprave.RedniBroj
                _Command.Parameters.Add("@Sifra", SqlDbType.VarChar).Value = _NaimPrilozeneIsprave.Sifra
                ' The procedure parameter @S is filled from the Zbirni column. Binding is by
                ' parameter name, so renaming either side breaks the call.
                _Command.Parameters.Add("@S", SqlDbType.VarChar).Value = _NaimPrilozeneIsprave.Zbirni
                _Command.Parameters.Add("@OriginalDok", SqlDbType.NVarChar).Value = _NaimPrilozeneIsprave.OriginalDok
                _Command.Parameters.Add("@Iznos", SqlDbType.VarChar).Value = _NaimPrilozeneIsprave.Iznos
                _Command.Parameters.Add("@CI", SqlDbType.VarChar).Value = _NaimPrilozeneIsprave.CI
                _Command.Parameters.Add("@VrstaIsprave", SqlDbType.NVarChar).Value = _NaimPrilozeneIsprave.VrstaIsprave
                _Command.Parameters.Add("@BrojDok", SqlDbType.NVarChar).Value = _NaimPrilozeneIsprave.BrojDok
                _Command.Parameters.Add("@Godina", SqlDbType.VarChar).Value = _NaimPrilozeneIsprave.Godina
                _Command.Parameters.Add("@Proizvod", SqlDbType.NVarChar).Value = _NaimPrilozeneIsprave.Proizvod
                ' Datum and Godina of an attached document are sent as VarChar, so the date
                ' travels as text. The shipment and DCV loops send their Datum as DateTime
                ' instead.
                _Command.Parameters.Add("@Datum", SqlDbType.VarChar).Value = _NaimPrilozeneIsprave.Datum
                _Command.Parameters.Add("@PIB", SqlDbType.VarChar).Value = _NaimPrilozeneIsprave.PIB
                _Command.Parameters.Add("@Valuta", SqlDbType.VarChar).Value = _NaimPrilozeneIsprave.Valuta
                _Command.ExecuteNonQuery()
            Next

            'Update specifikacije isprava
            For Each _SpecIsprave As DSDeklaracijaERP.SpecifikacijaIspravaRow In Deklaracija.SpecifikacijaIsprava
                _Command.CommandType = CommandType.StoredProcedure
                _Command.CommandText = "usp_SnimiSpecifikacijuIsprava"
                _Command.Parameters.Clear()
                _Command.Parameters.Add("@BrojDeklaracije", SqlDbType.VarChar).Value = _SpecIsprave.BrojDeklaracije
                ' RBNaimenovanje is the column that the per-item delete matched against the item's
                ' RedniBroj. A specification row is linked to its item only through this value.
                _Command.Parameters.Add("@RBNaimenovanje", SqlDbType.Int).Value = _SpecIsprave.RBNaimenovanje
                _Command.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = _SpecIsprave.RedniBroj
                _Command.Parameters.Add("@CarinskaIspostava", SqlDbType.VarChar).Value = _SpecIsprave.CarinskaIspostava
                _Command.Parameters.Add("@VrstaIsprave", SqlDbType.VarChar).Value = _SpecIsprave.VrstaIsprave
                _Command.Parameters.Add("@BrojIsprave", SqlDbType.VarChar).Value = _SpecIsprave.BrojIsprave
                _Command.Parameters.Add("@Godina", SqlDbType.VarChar).Value = _SpecIsprave.Godina
                _Command.Parameters.Add("@Naimenovanje", SqlDbType.Int).Value = _SpecIsprave.Naimenovanje
                _Command.Parameters.Add("@BrutoMasa", SqlDbType.Decimal).Value = _SpecIsprave.BrutoMasa
                _Command.Parameters.Add("@BrojKoleta", SqlDbType.Int).Value = _SpecIsprave.BrojKoleta
                _Command.ExecuteNonQuery()
            Next

            'DELETE OSTATAK OD SPECIFIKACIJE VOZILA
            _Command.CommandType = CommandType.Text
            ' Vehicles follow the same trimming rule as goods items: they are numbered 1 to Count,
            ' and stored rows above the new count are deleted before the remaining ones are saved.
            _Command.CommandText = "DELETE SpecifikacijaVozila WHERE BrojDeklaracije=@BrojDeklaracije AND RedniBroj>@RedniBroj"
            _Command.Parameters.Clear()
            _Command.Parameters.Add("@BrojDeklaracije", SqlDbType.VarChar).Value = Deklaracija.Deklaracija(0).BrojDokumenta
            ' For example, with four stored vehicles and two rows in the dataset, @RedniBroj is 2
            ' and vehicles 3 and 4 are deleted. With no vehicle rows, Count is 0 and every stored
            ' vehicle of the declaration is removed.
            _Command.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = Deklaracija.SpecifikacijaVozila.Count
            _Command.ExecuteNonQuery()

            'UPDATE SPECIFIKACIJE VOZILA
            For Each _SpecifikacijaVozila As DSDeklaracijaERP.SpecifikacijaVozilaRow In Deklaracija.SpecifikacijaVozila
                _Command.CommandType = CommandType.StoredProcedure
                _Command.CommandText = "usp_SnimiSpecifikacijaVozila"
                _Command.Parameters.Clear()
                _Command.Parameters.Add("@BrojDeklaracije", SqlDbType.VarChar).Value = _SpecifikacijaVozila.BrojDeklaracije
                _Command.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = _SpecifikacijaVozila.RedniBroj
                _Command.Parameters.Add("@RegBroj", SqlDbType.NVarChar).Value = _SpecifikacijaVozila.RegBroj
                _Command.Parameters.Add("@RegBrojPrikolice", SqlDbType.NVarChar).Value = _SpecifikacijaVozila.RegBrojPrikolice
                _Command.Parameters.Add("@Zemlja", SqlDbType.NVarChar).Value = _SpecifikacijaVozila.Zemlja
                _Command.ExecuteNonQuery()
            Next

            'DELETE OSTATAK OD POSILJKE
            _Command.CommandType = CommandType.Text
            ' Shipment rows above the new count are deleted first; an empty list removes them all.
            ' The parameters are added in a different order than they appear in the SQL. SqlClient
            ' binds by name, so the order does not matter.
            _Command.CommandText = "DELETE SpisakPosiljke WHERE BrojDokumenta=@BrojDokumenta AND RedniBroj>@RedniBroj"
            _Command.Parameters.Clear()
            ' For example, three stored shipment rows and one row in the dataset give @RedniBroj
            ' 1, so rows 2 and 3 of this document number are removed before the remaining row is
            ' saved.
            _Command.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = Deklaracija.SpisakPosiljke.Count
            _Command.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = Deklaracija.Deklaracija(0).BrojDokumenta
            _Command.ExecuteNonQuery()

            'SNIMANJE POSILJKE
            For Each _SpisakPosiljke As DSDeklaracijaERP.SpisakPosiljkeRow In Deklaracija.SpisakPosiljke

                _Command.CommandType = CommandType.StoredProcedure
                _Command.CommandText = "usp_SnimiSpisakPosiljke"
                _Command.Parameters.Clear()
                ' BrojDokumenta goes to the procedure as NVarChar here. The trimming DELETE above
                ' sent the header's number as VarChar for the same BrojDokumenta column.
                _Command.Parameters.Add("@BrojDokumenta", SqlDbType.NVarChar).Value = _SpisakPosiljke.BrojDokumenta
                _Command.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = _SpisakPosiljke.RedniBroj
                ' The UPDATE after this call looks up a declaration by this same
                ' BrojOriginalDokumenta value.
                _Command.Parameters.Add("@BrojOriginalDokumenta", SqlDbType.NVarChar).Value = _SpisakPosiljke.BrojOriginalDokumenta
                _Command.Parameters.Add("@OrgJedID", SqlDbType.NVarChar).Value = _SpisakPosiljke.OrgJedID
                _Command.Parameters.Add("@KorisnikID", SqlDbType.NVarChar).Value = _SpisakPosiljke.KorisnikID
                _Command.Parameters.Add("@Pozicija", SqlDbType.NVarChar).Value = _SpisakPosiljke.Pozicija
                _Command.Parameters.Add("@Opis", SqlDbType.NVarChar).Value = _SpisakPosiljke.Opis
                _Command.Parameters.Add("@VrstaDokumentaID", SqlDbType.Int).Value = _SpisakPosiljke.VrstaDokumentaID
                _Command.Parameters.Add("@TipDokumenta", SqlDbType.Int).Value = _SpisakPosiljke.TipDokumenta
                ' Datum is taken from the row. Datum2 is filled on the client at save time, just
                ' below.
                _Command.Parameters.Add("@Datum", SqlDbType.DateTime).Value = _SpisakPosiljke.Datum
                ' Date.Now is taken on the client, in its local time, once per row. Rows saved in
                ' one call can therefore carry slightly different values.
                _Command.Parameters.Add("@Datum2", SqlDbType.DateTime).Value = Date.Now
                _Command.Parameters.Add("@Postupak", SqlDbType.Int).Value = _SpisakPosiljke.Postupak
                _Command.Parameters.Add("@RUB1P1", SqlDbType.NVarChar).Value = _SpisakPosiljke.RUB1P1
                _Command.Parameters.Add("@RUB1P2", SqlDbType.NVarChar).Value = _SpisakPosiljke.RUB1P2
                _Command.Parameters.Add("@RUB1P3", SqlDbType.NVarChar).Value = _SpisakPosiljke.RUB1P3
                _Command.Parameters.Add("@RUB1P4", SqlDbType.NVarChar).Value = _SpisakPosiljke.RUB1P4
                _Command.Parameters.Add("@RUB1P5", SqlDbType.NVarChar).Value = _SpisakPosiljke.RUB1P5
                _Command.Parameters.Add("@RUB1P6", SqlDbType.NVarChar).Value = _SpisakPosiljke.RUB1P6
                _Command.Parameters.Add("@RUB1P7", SqlDbType.NVarChar).Value = _SpisakPosiljke.RUB1P7
                _Command.Parameters.Add("@RUB2P1", SqlDbType.NVarChar).Value = _SpisakPosiljke.RUB2P1
                _Command.Parameters.Add("@RUB3P1", SqlDbType.NVarChar).Value = _SpisakPosiljke.RUB3P1
                _Command.Parameters.Add("@RUB4P1", SqlDbType.NVarChar).Value = _SpisakPosiljke.RUB4P1
                _Command.Parameters.Add("@RUB5P1", SqlDbType.NVarChar).Value = _SpisakPosiljke.RUB5P1
                _Command.Parameters.Add("@RUB6P1", SqlDbType.NVarChar).Value = _SpisakPosiljke.RUB6P1
                _Command.Parameters.Add("@RUB7P1", SqlDbType.NVarChar).Value = _SpisakPosiljke.RUB7P1
                _Command.Parameters.Add("@RUB7P2", SqlDbType.NVarChar).Value = _SpisakPosiljke.RUB7P2
                _Command.Parameters.Add("@RUB7P3", SqlDbType.NVarChar).Value = _SpisakPosiljke.RUB7P3
                _Command.ExecuteNonQuery()

                'Update baze u prethodnom delu da je dodata pošiljka
                _Command.CommandType = CommandType.Text
                ' Marks the declaration this shipment row refers to as being on a shipment list.
                ' It runs inside the same transaction, so it is undone with everything else on
                ' failure. A number that matches no declaration updates nothing and raises no
                ' error.
                _Command.CommandText = "UPDATE Deklaracija SET SpisakPosiljke = 1 WHERE BrojDokumenta = @BrojOriginalDokumenta"
                _Command.Parameters.Clear()
                _Command.Parameters.Add("@BrojOriginalDokumenta", SqlDbType.NVarChar).Value = _SpisakPosiljke.BrojOriginalDokumenta
                ' This runs once per shipment row. Two rows that name the same original
                ' declaration set its flag to 1 twice, which leaves the same result.
                _Command.ExecuteNonQuery()
            Next

            'DCV
            For Each _DCV As DSDeklaracijaERP.DCVRow In Deklaracija.DCV
                ' Each DCV row is handled in two steps within one pass: first its DCVBIS rows
                ' above the count held in the dataset are trimmed, then the DCV row itself is
                ' saved. The connection assigned here is the one already set before the
                ' transaction began.
                _Command.Connection = _Connection
                _Command.CommandType = CommandType.Text
                ' The DCVBIS trimming runs once per DCV row. It is keyed by that row's document
                ' number and bounded by the count of that DCV's own DCVBIS rows. With no DCV rows in
                ' the dataset no DCVBIS row is deleted, though the DCVBIS loop below still saves its
                ' rows.
                _Command.CommandText = "DELETE DCVBIS WHERE BrojDokumenta=@BrojDokumenta AND RedniBroj>@RedniBroj"
                _Command.Parameters.Clear()
                ' Cast turns the typed table into a sequence of DCVBIS rows so that Count can take
                ' a predicate. For example, a DCV numbered X, with three DCVBIS rows for X and two
                ' for another number, gives @RedniBroj 3. Stored DCVBIS rows of X numbered 4 and
                ' above are then deleted. A DCV with no DCVBIS rows gives 0 and removes all of its
                ' stored DCVBIS rows.
                _Command.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = Deklaracija.DCVBIS.Cast(Of DSDeklaracijaERP.DCVBISRow)().Count(Function(r) r.BrojDokumenta = _DCV.BrojDokumenta)
                _Command.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = _DCV.BrojDokumenta
                _Command.ExecuteNonQuery()
                ' The DCV row is saved after its own DCVBIS trim, in the same pass. The trim for
                ' the next DCV row then runs on the next pass.
                _Command.CommandType = CommandType.StoredProcedure
                _Command.CommandText = "usp_SnimiDCV"
                _Command.Parameters.Clear()
                _Command.Parameters.Add("@BrojDokumenta", SqlDbType.NVarChar).Value = _DCV.BrojDokumenta
                _Command.Parameters.Add("@BrojOriginalDokumenta", SqlDbType.NVarChar).Value = _DCV.BrojOriginalDokumenta
                _Command.Parameters.Add("@OrgJedID", SqlDbType.NVarChar).Value = _DCV.OrgJedID
                _Command.Parameters.Add("@KorisnikID", SqlDbType.NVarChar).Value = _DCV.KorisnikID
                _Command.Parameters.Add("@Pozicija", SqlDbType.NVarChar).Value = _DCV.Pozicija
                _Command.Parameters.Add("@Opis", SqlDbType.NVarChar).Value = _DCV.Opis
                _Command.Parameters.Add("@VrstaDokumentaID", SqlDbType.Int).Value = _DCV.VrstaDokumentaID
                _Command.Parameters.Add("@TipDokumenta", SqlDbType.Int).Value = _DCV.TipDokumenta
                _Command.Parameters.Add("@Datum", SqlDbType.DateTime).Value = _DCV.Datum
                _Command.Parameters.Add("@Datum2", SqlDbType.DateTime).Value = Date.Now
                _Command.Parameters.Add("@Postupak", SqlDbType.Int).Value = _DCV.Postupak
                _Command.Parameters.Add("@RUB1P1", SqlDbType.NVarChar).Value = _DCV.RUB1P1
                _Command.Parameters.Add("@RUB1P2", SqlDbType.NVarChar).Value = _DCV.RUB1P2
                _Command.Parameters.Add("@RUB1P3", SqlDbType.NVarChar).Value = _DCV.RUB1P3
                _Command.Parameters.Add("@RUB2P1", SqlDbType.NVarChar).Value = _DCV.RUB2P1
                _Command.Parameters.Add("@RUB2P2", SqlDbType.NVarChar).Value = _DCV.RUB2P2
                _Command.Parameters.Add("@RUB2P3", SqlDbType.NVarChar).Value = _DCV.RUB2P3
                _Command.Parameters.Add("@RUB2P4", SqlDbType.NVarChar).Value = _DCV.RUB2P4
                _Command.Parameters.Add("@RUB2P5", SqlDbType.NVarChar).Value = _DCV.RUB2P5
                _Command.Parameters.Add("@RUB2P6", SqlDbType.NVarChar).Value = _DCV.RUB2P6
                _Command.Parameters.Add("@RSBP1", SqlDbType.NVarChar).Value = _DCV.RSBP1
                _Command.Parameters.Add("@RUB3P1", SqlDbType.NVarChar).Value = _DCV.RUB3P1
                _Command.Parameters.Add("@RUB4P1", SqlDbType.NVarChar).Value = _DCV.RUB4P1
                _Command.Parameters.Add("@RUB5P1", SqlDbType.NVarChar).Value = _DCV.RUB5P1
                _Command.Parameters.Add("@RUB5P2", SqlDbType.NVarChar).Value = _DCV.RUB5P2
                _Command.Parameters.Add("@RUB6P1", SqlDbType.NVarChar).Value = _DCV.RUB6P1
                _Command.Parameters.Add("@RUB7P1", SqlDbType.NVarChar).Value = _DCV.RUB7P1
                _Command.Parameters.Add("@RUB7A1", SqlDbType.NVarChar).Value = _DCV.RUB7A1
                _Command.Parameters.Add("@RUB7A2", SqlDbType.NVarChar).Value = _DCV.RUB7A2
                _Command.Parameters.Add("@RUB7B1", SqlDbType.NVarChar).Value = _DCV.RUB7B1
                _Command.Parameters.Add("@RUB7B2", SqlDbType.NVarChar).Value = _DCV.RUB7B2
                _Command.Parameters.Add("@RUB7C1", SqlDbType.NVarChar).Value = _DCV.RUB7C1
                _Command.Parameters.Add("@RUB7C2", SqlDbType.NVarChar).Value = _DCV.RUB7C2
                _Command.Parameters.Add("@RUB8P1", SqlDbType.NVarChar).Value = _DCV.RUB8P1
                _Command.Parameters.Add("@RUB8A1", SqlDbType.NVarChar).Value = _DCV.RUB8A1
                _Command.Parameters.Add("@RUB8A2", SqlDbType.NVarChar).Value = _DCV.RUB8A2
                _Command.Parameters.Add("@RUB8B1", SqlDbType.NVarChar).Value = _DCV.RUB8B1
                _Command.Parameters.Add("@RUB8B2", SqlDbType.NVarChar).Value = _DCV.RUB8B2
                _Command.Parameters.Add("@RUB9P1", SqlDbType.NVarChar).Value = _DCV.RUB9P1
                _Command.Parameters.Add("@RUB9A1", SqlDbType.NVarChar).Value = _DCV.RUB9A1
                _Command.Parameters.Add("@RUB9A2", SqlDbType.NVarChar).Value = _DCV.RUB9A2
                _Command.Parameters.Add("@RUB9B1", SqlDbType.NVarChar).Value = _DCV.RUB9B1
                _Command.Parameters.Add("@RUB9B2", SqlDbType.NVarChar).Value = _DCV.RUB9B2
                _Command.Parameters.Add("@RUB10P1", SqlDbType.NVarChar).Value = _DCV.RUB10P1
                _Command.Parameters.Add("@RUB10P2", SqlDbType.NVarChar).Value = _DCV.RUB10P2
                _Command.Parameters.Add("@RUB10P3", SqlDbType.NVarChar).Value = _DCV.RUB10P3
                _Command.Parameters.Add("@RUB10P4", SqlDbType.NVarChar).Value = _DCV.RUB10P4
                _Command.ExecuteNonQuery()

            Next

            'SNIMANJE DCV BIS
            For Each _DCVBIS As DSDeklaracijaERP.DCVBISRow In Deklaracija.DCVBIS
                ' DCVBIS rows are written after the DCV loop, so the trimming delete inside that
                ' loop cannot remove rows saved here.
                _Command.CommandType = CommandType.StoredProcedure
                _Command.CommandText = "usp_SnimiDCVBIS"
                _Command.Parameters.Clear()
                ' A DCVBIS row whose BrojDokumenta matches none of the DCV rows in the dataset is
                ' still saved here. Its stored rows above the count were never trimmed, because
                ' the trim runs only for DCV rows.
                _Command.Parameters.Add("@BrojDokumenta", SqlDbType.VarChar).Value = _DCVBIS.BrojDokumenta
                _Command.Parameters.Add("@RedniBroj", SqlDbType.Int).Value = _DCVBIS.RedniBroj
                _Command.Parameters.Add("@RUBSB2", SqlDbType.NVarChar).Value = _DCVBIS.RUBSB2
                ' RUBNP1 to RUBNP3 are Int, and most of the boxes below are Money. A value in any
                ' of them that cannot convert to its parameter type fails this call and rolls back
                ' the whole save.
                _Command.Parameters.Add("@RUBNP1", SqlDbType.Int).Value = _DCVBIS.RUBNP1
                _Command.Parameters.Add("@RUBNP2", SqlDbType.Int).Value = _DCVBIS.RUBNP2
                _Command.Parameters.Add("@RUBNP3", SqlDbType.Int).Value = _DCVBIS.RUBNP3
                ' Amounts typed Money keep at most four decimal places, so anything finer is lost
                ' on the way to the server.
                _Command.Parameters.Add("@RUB11A1", SqlDbType.Money).Value = _DCVBIS.RUB11A1
                _Command.Parameters.Add("@RUB11A2", SqlDbType.Money).Value = _DCVBIS.RUB11A2
                _Command.Parameters.Add("@RUB11A3", SqlDbType.Money).Value = _DCVBIS.RUB11A3
                _Command.Parameters.Add("@RUB11B1", SqlDbType.Money).Value = _DCVBIS.RUB11B1
                _Command.Parameters.Add("@RUB11B2", SqlDbType.Money).Value = _DCVBIS.RUB11B2
                _Command.Parameters.Add("@RUB11B3", SqlDbType.Money).Value = _DCVBIS.RUB11B3
                _Command.Parameters.Add("@RUB11C1", SqlDbType.Money).Value = _DCVBIS.RUB11C1
                _Command.Parameters.Add("@RUB11C2", SqlDbType.Money).Value = _DCVBIS.RUB11C2
                _Command.Parameters.Add("@RUB11C3", SqlDbType.Money).Value = _DCVBIS.RUB11C3
                _Command.Parameters.Add("@RUB12P1", SqlDbType.Money).Value = _DCVBIS.RUB12P1
                _Command.Parameters.Add("@RUB12P2", SqlDbType.Money).Value = _DCVBIS.RUB12P2
                _Command.Parameters.Add("@RUB12P3", SqlDbType.Money).Value = _DCVBIS.RUB12P3
                _Command.Parameters.Add("@RUB13A1", SqlDbType.Money).Value = _DCVBIS.RUB13A1
                _Command.Parameters.Add("@RUB13A2", SqlDbType.Money).Value = _DCVBIS.RUB13A2
                _Command.Parameters.Add("@RUB13A3", SqlDbType.Money).Value = _DCVBIS.RUB13A3
                _Command.Parameters.Add("@RUB13B1", SqlDbType.Money).Value = _DCVBIS.RUB13B1
                _Command.Parameters.Add("@RUB13B2", SqlDbType.Money).Value = _DCVBIS.RUB13B2
                _Command.Parameters.Add("@RUB13B3", SqlDbType.Money).Value = _DCVBIS.RUB13B3
                _Command.Parameters.Add("@RUB13C1", SqlDbType.Money).Value = _DCVBIS.RUB13C1
                _Command.Parameters.Add("@RUB13C2", SqlDbType.Money).Value = _DCVBIS.RUB13C2
                _Command.Parameters.Add("@RUB13C3", SqlDbType.Money).Value = _DCVBIS.RUB13C3
                _Command.Parameters.Add("@RUB14A1", SqlDbType.Money).Value = _DCVBIS.RUB14A1
                _Command.Parameters.Add("@RUB14A2", SqlDbType.Money).Value = _DCVBIS.RUB14A2
                _Command.Parameters.Add("@RUB14A3", SqlDbType.Money).Value = _DCVBIS.RUB14A3
                _Command.Parameters.Add("@RUB14B1", SqlDbType.Money).Value = _DCVBIS.RUB14B1
                _Command.Parameters.Add("@RUB14B2", SqlDbType.Money).Value = _DCVBIS.RUB14B2
                _Command.Parameters.Add("@RUB14B3", SqlDbType.Money).Value = _DCVBIS.RUB14B3
                _Command.Parameters.Add("@RUB14C1", SqlDbType.Money).Value = _DCVBIS.RUB14C1
                _Command.Parameters.Add("@RUB14C2", SqlDbType.Money).Value = _DCVBIS.RUB14C2
                _Command.Parameters.Add("@RUB14C3", SqlDbType.Money).Value = _DCVBIS.RUB14C3
                _Command.Parameters.Add("@RUB14D1", SqlDbType.Money).Value = _DCVBIS.RUB14D1
                _Command.Parameters.Add("@RUB14D2", SqlDbType.Money).Value = _DCVBIS.RUB14D2
                _Command.Parameters.Add("@RUB14D3", SqlDbType.Money).Value = _DCVBIS.RUB14D3
                _Command.Parameters.Add("@RUB15P1", SqlDbType.Money).Value = _DCVBIS.RUB15P1
                _Command.Parameters.Add("@RUB15P2", SqlDbType.Money).Value = _DCVBIS.RUB15P2
                _Command.Parameters.Add("@RUB15P3", SqlDbType.Money).Value = _DCVBIS.RUB15P3
                _Command.Parameters.Add("@RUB16P1", SqlDbType.Money).Value = _DCVBIS.RUB16P1
                _Command.Parameters.Add("@RUB16P2", SqlDbType.Money).Value = _DCVBIS.RUB16P2
                _Command.Parameters.Add("@RUB16P3", SqlDbType.Money).Value = _DCVBIS.RUB16P3
                _Command.Parameters.Add("@RUB17P1", SqlDbType.NVarChar).Value = _DCVBIS.RUB17P1
                _Command.Parameters.Add("@RUB17A1", SqlDbType.Money).Value = _DCVBIS.RUB17A1
                _Command.Parameters.Add("@RUB17A2", SqlDbType.Money).Value = _DCVBIS.RUB17A2
                _Command.Parameters.Add("@RUB17A3", SqlDbType.Money).Value = _DCVBIS.RUB17A3
                _Command.Parameters.Add("@RUB17B1", SqlDbType.Money).Value = _DCVBIS.RUB17B1
                _Command.Parameters.Add("@RUB17B2", SqlDbType.Money).Value = _DCVBIS.RUB17B2
                _Command.Parameters.Add("@RUB17B3", SqlDbType.Money).Value = _DCVBIS.RUB17B3
                _Command.Parameters.Add("@RUB17C1", SqlDbType.Money).Value = _DCVBIS.RUB17C1
                _Command.Parameters.Add("@RUB17C2", SqlDbType.Money).Value = _DCVBIS.RUB17C2
                _Command.Parameters.Add("@RUB17C3", SqlDbType.Money).Value = _DCVBIS.RUB17C3
                _Command.Parameters.Add("@RUB18P1", SqlDbType.Money).Value = _DCVBIS.RUB18P1
                _Command.Parameters.Add("@RUB18P2", SqlDbType.Money).Value = _DCVBIS.RUB18P2
                _Command.Parameters.Add("@RUB18P3", SqlDbType.Money).Value = _DCVBIS.RUB18P3
                _Command.Parameters.Add("@RUB19P1", SqlDbType.Money).Value = _DCVBIS.RUB19P1
                _Command.Parameters.Add("@RUB19P2", SqlDbType.Money).Value = _DCVBIS.RUB19P2
                _Command.Parameters.Add("@RUB19P3", SqlDbType.Money).Value = _DCVBIS.RUB19P3
                _Command.Parameters.Add("@RUB20P1", SqlDbType.Money).Value = _DCVBIS.RUB20P1
                _Command.Parameters.Add("@RUB20P2", SqlDbType.Money).Value = _DCVBIS.RUB20P2
                _Command.Parameters.Add("@RUB20P3", SqlDbType.Money).Value = _DCVBIS.RUB20P3
                _Command.Parameters.Add("@RUB21N1", SqlDbType.NVarChar).Value = _DCVBIS.RUB21N1
                _Command.Parameters.Add("@RUB21P1", SqlDbType.Money).Value = _DCVBIS.RUB21P1
                _Command.Parameters.Add("@RUB21P2", SqlDbType.Money).Value = _DCVBIS.RUB21P2
                _Command.Parameters.Add("@RUB21P3", SqlDbType.Money).Value = _DCVBIS.RUB21P3
                _Command.Parameters.Add("@RUB22P1", SqlDbType.Money).Value = _DCVBIS.RUB22P1
                _Command.Parameters.Add("@RUB22P2", SqlDbType.Money).Value = _DCVBIS.RUB22P2
                _Command.Parameters.Add("@RUB22P3", SqlDbType.Money).Value = _DCVBIS.RUB22P3
                _Command.Parameters.Add("@RUB23P1", SqlDbType.Money).Value = _DCVBIS.RUB23P1
                _Command.Parameters.Add("@RUB23P2", SqlDbType.Money).Value = _DCVBIS.RUB23P2
                _Command.Parameters.Add("@RUB23P3", SqlDbType.Money).Value = _DCVBIS.RUB23P3
                _Command.Parameters.Add("@RUB24P1", SqlDbType.Money).Value = _DCVBIS.RUB24P1
                _Command.Parameters.Add("@RUB24P2", SqlDbType.Money).Value = _DCVBIS.RUB24P2
                _Command.Parameters.Add("@RUB24P3", SqlDbType.Money).Value = _DCVBIS.RUB24P3
                _Command.Parameters.Add("@RUBRedniBroj", SqlDbType.NVarChar).Value = _DCVBIS.RUBRedniBroj
                _Command.Parameters.Add("@RUBIznosValuta", SqlDbType.NVarChar).Value = _DCVBIS.RUBIznosValuta
                _Command.Parameters.Add("@RUBKursValuta", SqlDbType.NVarChar).Value = _DCVBIS.RUBKursValuta
                ' There is one procedure call per DCVBIS row. A failure on any row abandons the
                ' remaining rows, and the rollback also undoes everything written earlier in this
                ' method.
                _Command.ExecuteNonQuery()
            Next
            ' Commit runs only after every statement above has succeeded.
            _Transaction.Commit()
        Catch ex As Exception
            ' _Transaction is still Nothing when the failure came before BeginTransaction, such as
            ' an empty header table or a failed Open. In that case there is nothing to roll back.
            If _Transaction IsNot Nothing Then
                ' If Rollback itself throws, for instance because the connection has already
                ' broken, that exception leaves the Catch in place of the wrapped one below. The
                ' Finally block still runs.
                _Transaction.Rollback()
            End If
            ' Callers receive a plain Exception holding the original message and source. The
            ' original's inner exception becomes its inner exception. The original exception
            ' object itself, with its type, error numbers and stack trace, is not passed on.
            Throw New Exception(ex.Message & ", " & ex.Source, ex.InnerException)
        Finally
            ' Runs on success and on failure. Closing a connection that never opened does not
            ' throw. Closing one with an uncommitted transaction rolls that transaction back on
            ' the server.
            _Command.Dispose()
            ' When pooling is enabled in the connection string, Close returns the underlying
            ' connection to the SqlClient pool rather than ending the server session.
            _Connection.Close()
            ' Dispose after Close releases the connection object. A connection that was never
            ' opened is disposed the same way.
            _Connection.Dispose()
        End Try

    End Sub

#End Region

End Class
