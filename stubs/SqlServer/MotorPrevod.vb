' Stands in for SQL Server (see README): rewrites parsed T-SQL into SQLite's SQL. The statement's own
' tokens are copied, and the nodes SQLite lacks are written anew: names ([x], dbo., system tables),
' variables (bound as SQLite parameters), TOP, ISNULL, LEFT/RIGHT/LEN, CAST/CONVERT, + on strings,
' GETDATE/DATEADD, SCOPE_IDENTITY, inline table-valued functions, UPDATE/DELETE forms with FROM.
Option Strict On
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite
Imports Microsoft.SqlServer.TransactSql.ScriptDom

''' <summary>
''' Turns a parsed T-SQL fragment into SQLite text: Prevedi has Sakupljac index the nodes worth
''' rewriting by their first token, then Opseg copies the tokens one by one and hands the longest
''' such node starting at each token to Prepisi, which recurses through Emit. The text calls srv_
''' functions, so Registruj has to have run on the connection first. Greska turns SQLite's errors
''' back into SQL Server error numbers.
''' </summary>
Friend Class Prevodilac
    Private ReadOnly _m As Motor
    Private ReadOnly _k As Motor.Kontekst
    ''' <summary>SQLite parameters the text uses, by name, with their SQLite values.</summary>
    Public ReadOnly Parametri As Dictionary(Of String, Object)
    ''' <summary>The table an INSERT went into.</summary>
    Public Tabela As String
    Private _tokeni As IList(Of TSqlParserToken)
    Private ReadOnly _cvorovi As New Dictionary(Of Integer, List(Of TSqlFragment))
    Private ReadOnly _svi As New HashSet(Of TSqlFragment)
    Private ReadOnly _aktivni As New HashSet(Of TSqlFragment)
    Private _zamene As Dictionary(Of String, String)

    Public Sub New(m As Motor, k As Motor.Kontekst, Optional parametri As Dictionary(Of String, Object) = Nothing)
        _m = m
        _k = k
        Me.Parametri = If(parametri, New Dictionary(Of String, Object))
    End Sub

    Public Shared Function Q(ime As String) As String
        Return """" & ime.Replace("""", """""") & """"
    End Function

    ''' <summary>The T-SQL text of a type, lower case, without brackets or spaces.</summary>
    Public Shared Function TekstTipa(dt As DataTypeReference) As String
        If dt Is Nothing Then Return "sql_variant"
        Dim sb As New StringBuilder
        For i = dt.FirstTokenIndex To dt.LastTokenIndex
            sb.Append(dt.ScriptTokenStream(i).Text)
        Next
        Return Regex.Replace(sb.ToString().ToLowerInvariant(), "[\[\]\s""]|^dbo\.|^sys\.", "")
    End Function

    ''' <summary>A type as declared to SQLite: lower case, its arguments after underscores ("decimal_18_2").</summary>
    Public Shared Function Deklaracija(tekstTipa As String) As String
        ' decimal and money get SQLite's REAL affinity ("_real"), so that 100 / 3 divides as SQL Server does.
        Dim realan = {"decimal", "money"}.Contains(Motor.TipIz(tekstTipa).Tip)
        Return tekstTipa.Replace("(", "_").Replace(",", "_").Replace(")", "") & If(realan, "_real", "")
    End Function

    Private Class Sakupljac
        Inherits TSqlFragmentVisitor
        Public P As Prevodilac
        Public Overrides Sub Visit(node As TSqlFragment)
            If P._svi.Add(node) AndAlso P.Zanimljiv(node) Then
                Dim lista As List(Of TSqlFragment) = Nothing
                If Not P._cvorovi.TryGetValue(node.FirstTokenIndex, lista) Then lista = New List(Of TSqlFragment) : P._cvorovi(node.FirstTokenIndex) = lista
                lista.Add(node)
            End If
        End Sub
    End Class

    Private Function Zanimljiv(n As TSqlFragment) As Boolean
        Select Case True
            Case TypeOf n Is NamedTableReference, TypeOf n Is SchemaObjectFunctionTableReference, TypeOf n Is FunctionCall,
                 TypeOf n Is CastCall, TypeOf n Is ConvertCall, TypeOf n Is SelectSetVariable,
                 TypeOf n Is GlobalVariableExpression, TypeOf n Is VariableReference, TypeOf n Is LeftFunctionCall, TypeOf n Is RightFunctionCall,
                 TypeOf n Is ExistsPredicate
                Return True
            Case TypeOf n Is BinaryExpression : Return DirectCast(n, BinaryExpression).BinaryExpressionType = BinaryExpressionType.Add
            Case TypeOf n Is QuerySpecification : Return DirectCast(n, QuerySpecification).TopRowFilter IsNot Nothing
            Case TypeOf n Is ColumnReferenceExpression
                Dim c = DirectCast(n, ColumnReferenceExpression)
                Return c.MultiPartIdentifier IsNot Nothing AndAlso c.MultiPartIdentifier.Count > 2
        End Select
        Return False
    End Function

    ''' <summary>SQLite text for a fragment (a statement, an expression, a predicate).</summary>
    Public Function Prevedi(f As TSqlFragment) As String
        If _tokeni IsNot f.ScriptTokenStream Then _tokeni = f.ScriptTokenStream : _cvorovi.Clear() : _svi.Clear()
        f.Accept(New Sakupljac With {.P = Me})
        Return Emit(f)
    End Function

    Private Function Emit(f As TSqlFragment) As String
        Return Opseg(f.FirstTokenIndex, f.LastTokenIndex)
    End Function

    Private Function Opseg(od As Integer, doT As Integer) As String
        Dim sb As New StringBuilder
        Dim i = od
        While i <= doT
            Dim n As TSqlFragment = Nothing
            Dim lista As List(Of TSqlFragment) = Nothing
            If _cvorovi.TryGetValue(i, lista) Then
                For Each c In lista
                    If c.LastTokenIndex <= doT AndAlso Not _aktivni.Contains(c) AndAlso (n Is Nothing OrElse c.LastTokenIndex > n.LastTokenIndex) Then n = c
                Next
            End If
            If n IsNot Nothing Then
                _aktivni.Add(n)
                Try
                    sb.Append(" "c).Append(Prepisi(n)).Append(" "c)
                Finally
                    _aktivni.Remove(n)
                End Try
                i = n.LastTokenIndex + 1
            Else
                sb.Append(Token(_tokeni(i)))
                i += 1
            End If
        End While
        Return sb.ToString()
    End Function

    Private Shared Function Token(t As TSqlParserToken) As String
        Select Case t.TokenType
            Case TSqlTokenType.WhiteSpace, TSqlTokenType.SingleLineComment, TSqlTokenType.MultilineComment : Return " "
            Case TSqlTokenType.Semicolon, TSqlTokenType.Exists : Return ""
            Case TSqlTokenType.QuotedIdentifier : Return Q(t.Text.Substring(1, t.Text.Length - 2).Replace("]]", "]").Replace("""""", """"))
            Case TSqlTokenType.UnicodeStringLiteral : Return t.Text.Substring(1)
            Case TSqlTokenType.HexLiteral : Return If(t.Text.Length > 2, "X'" & t.Text.Substring(2) & "'", "X''")
        End Select
        Return t.Text
    End Function

    Private Function Prepisi(n As TSqlFragment) As String
        Select Case True
            Case TypeOf n Is NamedTableReference
                Dim t = DirectCast(n, NamedTableReference)
                Dim so = t.SchemaObject
                Dim ime = so.BaseIdentifier.Value
                Dim sis = _m.SistemskaTabela(ime)
                If sis IsNot Nothing Then Return "(" & sis & ") AS " & Q(If(t.Alias?.Value, ime))
                Return Q(ime) & If(t.Alias Is Nothing, "", " AS " & Q(t.Alias.Value))
            Case TypeOf n Is SchemaObjectFunctionTableReference
                Return Tvf(DirectCast(n, SchemaObjectFunctionTableReference))
            Case TypeOf n Is ExistsPredicate
                ' ScriptDom leaves the EXISTS keyword out of the predicate's tokens; Token drops it elsewhere.
                Return "EXISTS " & Emit(DirectCast(n, ExistsPredicate).Subquery)
            Case TypeOf n Is FunctionCall
                Return Funkcija(DirectCast(n, FunctionCall))
            Case TypeOf n Is LeftFunctionCall
                Dim a = DirectCast(n, LeftFunctionCall).Parameters
                Return "substr(" & Emit(a(0)) & ", 1, " & Emit(a(1)) & ")"
            Case TypeOf n Is RightFunctionCall
                Dim a = DirectCast(n, RightFunctionCall).Parameters
                Return "srv_right(" & Emit(a(0)) & ", " & Emit(a(1)) & ")"
            Case TypeOf n Is CastCall
                Dim c = DirectCast(n, CastCall)
                Return "srv_cast(" & Emit(c.Parameter) & ", '" & TekstTipa(c.DataType) & "', NULL)"
            Case TypeOf n Is ConvertCall
                Dim c = DirectCast(n, ConvertCall)
                Return "srv_cast(" & Emit(c.Parameter) & ", '" & TekstTipa(c.DataType) & "', " & If(c.Style Is Nothing, "NULL", Emit(c.Style)) & ")"
            Case TypeOf n Is BinaryExpression
                Dim b = DirectCast(n, BinaryExpression)
                Return "srv_plus(" & Emit(b.FirstExpression) & ", " & Emit(b.SecondExpression) & ")"
            Case TypeOf n Is QuerySpecification
                Dim qs = DirectCast(n, QuerySpecification)
                Dim top = qs.TopRowFilter
                Dim tekst = Opseg(qs.FirstTokenIndex, top.FirstTokenIndex - 1) & " " & Opseg(top.LastTokenIndex + 1, qs.LastTokenIndex)
                ' TOP n PERCENT gets no LIMIT here, so every row comes back, while SQL Server
                ' returns only that share of the rows. WITH TIES is never looked at either, so
                ' only n rows are kept, while SQL Server also returns the rows tied with the last
                ' one.
                Return If(top.Percent, tekst, tekst & " LIMIT " & Emit(top.Expression))
            Case TypeOf n Is SelectSetVariable
                Return Emit(DirectCast(n, SelectSetVariable).Expression)
            Case TypeOf n Is ColumnReferenceExpression
                Dim ids = DirectCast(n, ColumnReferenceExpression).MultiPartIdentifier.Identifiers
                Return Q(ids(ids.Count - 2).Value) & "." & Q(ids(ids.Count - 1).Value)
            Case TypeOf n Is GlobalVariableExpression
                Return Globalna(DirectCast(n, GlobalVariableExpression).Name)
            Case TypeOf n Is VariableReference
                Dim ime = DirectCast(n, VariableReference).Name
                Dim z As String = Nothing
                If _zamene IsNot Nothing AndAlso _zamene.TryGetValue(ime.ToLowerInvariant(), z) Then Return z
                Dim v = _m.NadjiPromenljivu(_k, ime)
                Return Vezi("@" & ime.TrimStart("@"c).ToLowerInvariant(), Motor.ZaSqlite(v.Vrednost, v.Tip))
        End Select
        Throw New InvalidOperationException(n.GetType().Name)
    End Function

    Private Function Vezi(ime As String, vrednost As Object) As String
        Parametri(ime) = vrednost
        Return ime
    End Function

    Private Function Globalna(ime As String) As String
        Select Case ime.ToLowerInvariant()
            Case "@@identity" : Return Vezi("@__identity", Motor.ZaSqlite(_k.St.Identitet, Motor.TipIz("bigint")))
            Case "@@rowcount" : Return Vezi("@__rowcount", _k.St.BrojRedova)
            Case "@@trancount" : Return Vezi("@__trancount", _k.St.BrojTransakcija)
            ' @@ERROR is always 0 here, while SQL Server gives the number of the error raised by
            ' the statement just before it.
            Case "@@error" : Return "0"
            ' @@SPID is fixed at 51 here, while SQL Server gives each session its own ID.
            Case "@@spid" : Return "51"
            Case "@@dbts" : Return "(SELECT v FROM __dbts)"
            Case "@@version" : Return "'Microsoft SQL Server stand-in 15.0.2000.5 on SQLite " & SqliteVerzija & "'"
            Case "@@servername" : Return "'" & Environment.MachineName.Replace("'", "''") & "'"
        End Select
        ' Only the global variables listed above are known here. Others that SQL Server has, such
        ' as @@FETCH_STATUS or @@LANGUAGE, raise error 137 instead of giving a value.
        Throw New Motor.GreskaSrv(137, "Must declare the scalar variable """ & ime & """.", 15)
    End Function

    Private Shared ReadOnly Property SqliteVerzija As String
        Get
            Return SQLitePCL.raw.sqlite3_libversion().utf8_to_string()
        End Get
    End Property

    Private Function Funkcija(f As FunctionCall) As String
        Dim a = f.Parameters.Select(Function(p) Emit(p)).ToList()
        Dim deo = Function() "'" & f.Parameters(0).ScriptTokenStream(f.Parameters(0).FirstTokenIndex).Text.ToLowerInvariant() & "'"
        If f.CallTarget IsNot Nothing Then Throw New Motor.GreskaSrv(4121, "The stand-in runs no scalar user-defined function ('" & f.FunctionName.Value & "').")
        Select Case f.FunctionName.Value.ToLowerInvariant()
            ' ifnull keeps the second argument's full value, while SQL Server's ISNULL returns the
            ' first argument's type. So ISNULL(CAST(NULL AS varchar(2)), 'abc') is 'ab' in SQL
            ' Server and 'abc' here.
            Case "isnull" : Return "ifnull(" & a(0) & ", " & a(1) & ")"
            Case "len" : Return "length(rtrim(" & a(0) & "))"
            Case "substring" : Return "substr(" & String.Join(", ", a) & ")"
            Case "getdate" : Return "srv_getdate()"
            Case "dateadd" : Return "srv_dateadd(" & deo() & ", " & a(1) & ", " & a(2) & ")"
            Case "scope_identity" : Return Vezi("@__identity", Motor.ZaSqlite(_k.St.Identitet, Motor.TipIz("bigint")))
            Case "serverproperty" : Return "srv_serverproperty(" & a(0) & ")"
            ' DB_NAME always gives the session's database here and ignores any argument, while SQL
            ' Server gives the name of the database with the ID passed.
            Case "db_name" : Return "'" & _k.Sesija.Baza.Replace("'", "''") & "'"
        End Select
        Return Opseg(f.FirstTokenIndex, f.LastTokenIndex)
    End Function

    ''' <summary>An inline table-valued function in FROM: its SELECT as a subquery, the arguments put in
    ''' place of its parameters.</summary>
    Private Function Tvf(t As SchemaObjectFunctionTableReference) As String
        Dim ime = t.SchemaObject.BaseIdentifier.Value
        Dim tekst = _m.TekstObjekta(_k, ime, "IF")
        If tekst Is Nothing Then Throw New Motor.GreskaSrv(208, "Invalid object name '" & ime & "'.")
        Dim telo = DirectCast(_m.Parsiraj(tekst).Batches(0).Statements(0), FunctionStatementBody)
        Dim pod As New Prevodilac(_m, _k, Parametri) With {._zamene = New Dictionary(Of String, String)}
        For i = 0 To telo.Parameters.Count - 1
            Dim p = telo.Parameters(i)
            Dim arg = If(i < t.Parameters.Count AndAlso Not TypeOf t.Parameters(i) Is DefaultLiteral, "(" & Emit(t.Parameters(i)) & ")",
                         If(p.Value Is Nothing, "NULL", "(" & New Prevodilac(_m, _k, Parametri).Prevedi(p.Value) & ")"))
            pod._zamene(p.VariableName.Value.ToLowerInvariant()) = arg
        Next
        Dim sel = DirectCast(telo.ReturnType, SelectFunctionReturnType).SelectStatement
        Return "(" & pod.Prevedi(sel) & ") AS " & Q(If(t.Alias?.Value, ime))
    End Function

    ' ---- statements ----

    ''' <summary>INSERT, UPDATE or DELETE in SQLite's form.</summary>
    Public Function Dml(s As DataModificationStatement) As String
        Prevedi(s)
        Select Case True
            Case TypeOf s Is InsertStatement
                _k.St.Vrsta = "INSERT"
                Dim spec = DirectCast(s, InsertStatement).InsertSpecification
                Tabela = DirectCast(spec.Target, NamedTableReference).SchemaObject.BaseIdentifier.Value
                Dim sb As New StringBuilder("INSERT INTO " & Q(Tabela))
                If spec.Columns.Count > 0 Then
                    sb.Append(" (" & String.Join(", ", spec.Columns.Select(Function(c) Kolona(c))) & ")")
                ElseIf TypeOf spec.InsertSource IsNot ValuesInsertSource OrElse Not DirectCast(spec.InsertSource, ValuesInsertSource).IsDefaultValues Then
                    ' Without a column list SQL Server fills every column but the identity and the rowversion.
                    Dim kolone = _m.Upit2(_k, "SELECT name FROM pragma_table_info($1) WHERE lower(type) NOT IN ('rowversion', 'timestamp') " &
                                          "AND name NOT IN (SELECT kolona FROM __kolone WHERE objekat = $1) ORDER BY cid", Tabela)
                    If kolone.Count > 0 Then sb.Append(" (" & String.Join(", ", kolone.Select(Function(r) Q(CStr(r(0))))) & ")")
                End If
                Select Case True
                    Case TypeOf spec.InsertSource Is ValuesInsertSource
                        Dim v = DirectCast(spec.InsertSource, ValuesInsertSource)
                        If v.IsDefaultValues Then
                            sb.Append(" DEFAULT VALUES")
                        Else
                            sb.Append(" VALUES " & String.Join(", ", v.RowValues.Select(Function(r) "(" & String.Join(", ", r.ColumnValues.Select(Function(c) Emit(c))) & ")")))
                        End If
                    Case TypeOf spec.InsertSource Is SelectInsertSource
                        sb.Append(" " & Emit(DirectCast(spec.InsertSource, SelectInsertSource).Select))
                    Case Else
                        Throw New Motor.GreskaSrv(102, "The stand-in runs no INSERT ... EXEC.")
                End Select
                Return sb.ToString()
            Case TypeOf s Is UpdateStatement
                _k.St.Vrsta = "UPDATE"
                Dim spec = DirectCast(s, UpdateStatement).UpdateSpecification
                Dim postavke = spec.SetClauses.Cast(Of AssignmentSetClause)().ToList()
                Dim vrednosti = postavke.Select(Function(p) If(p.AssignmentKind = AssignmentKind.Equals, Emit(p.NewValue),
                    Kolona(p.Column) & " " & "+-*/"(CInt(p.AssignmentKind) - 1) & " (" & Emit(p.NewValue) & ")")).ToList()
                Dim gde = If(spec.WhereClause?.SearchCondition Is Nothing, "", " WHERE " & Emit(spec.WhereClause.SearchCondition))
                Dim cilj = DirectCast(spec.Target, NamedTableReference)
                If spec.FromClause Is Nothing Then
                    Return "UPDATE " & Emit(cilj) & " SET " & String.Join(", ", postavke.Select(Function(p, i) Kolona(p.Column) & " = " & vrednosti(i))) & gde
                End If
                Dim pravi As String = Nothing, oznaka As String = Nothing
                Dim od = Iz(spec.FromClause, cilj, pravi, oznaka)
                If pravi Is Nothing Then
                    Return "UPDATE " & Emit(cilj) & " SET " & String.Join(", ", postavke.Select(Function(p, i) Kolona(p.Column) & " = " & vrednosti(i))) & " FROM " & od & gde
                End If
                Return "UPDATE " & Q(pravi) & " SET " & String.Join(", ", postavke.Select(Function(p, i) Kolona(p.Column) & " = __u.v" & i)) &
                    " FROM (SELECT " & Q(oznaka) & ".rowid AS __rid" & String.Concat(vrednosti.Select(Function(v, i) ", " & v & " AS v" & i)) &
                    " FROM " & od & gde & ") AS __u WHERE " & Q(pravi) & ".rowid = __u.__rid"
            Case Else
                _k.St.Vrsta = "DELETE"
                Dim spec = DirectCast(s, DeleteStatement).DeleteSpecification
                Dim gde = If(spec.WhereClause?.SearchCondition Is Nothing, "", " WHERE " & Emit(spec.WhereClause.SearchCondition))
                Dim cilj = DirectCast(spec.Target, NamedTableReference)
                If spec.FromClause Is Nothing Then Return "DELETE FROM " & Emit(cilj) & gde
                Dim pravi As String = Nothing, oznaka As String = Nothing
                Dim od = Iz(spec.FromClause, cilj, pravi, oznaka)
                If pravi Is Nothing Then pravi = cilj.SchemaObject.BaseIdentifier.Value : oznaka = pravi : od = Q(pravi) & ", " & od
                Return "DELETE FROM " & Q(pravi) & " WHERE rowid IN (SELECT " & Q(oznaka) & ".rowid FROM " & od & gde & ")"
        End Select
    End Function

    Private Shared Function Kolona(c As ColumnReferenceExpression) As String
        Dim ids = c.MultiPartIdentifier.Identifiers
        Return Q(ids(ids.Count - 1).Value)
    End Function

    ''' <summary>The FROM list as text; finds the table (and its alias) the target names.</summary>
    Private Function Iz(od As FromClause, cilj As NamedTableReference, ByRef pravi As String, ByRef oznaka As String) As String
        Dim ime = cilj.SchemaObject.BaseIdentifier.Value
        Dim nadjena = Tabele(od).FirstOrDefault(Function(t) String.Equals(If(t.Alias?.Value, t.SchemaObject.BaseIdentifier.Value), ime, StringComparison.OrdinalIgnoreCase))
        If nadjena IsNot Nothing Then
            pravi = nadjena.SchemaObject.BaseIdentifier.Value
            oznaka = If(nadjena.Alias?.Value, pravi)
        End If
        Return String.Join(", ", od.TableReferences.Select(Function(t) Emit(t)))
    End Function

    ''' <summary>Per column of a SELECT: the name SQL Server gives it and a type from its expression
    ''' (za: a view is being made, so plain columns are named too).</summary>
    Public Function Nagovestaji(s As SelectStatement, Optional za As Boolean = False) As List(Of Tuple(Of String, Kolona))
        Dim qs = TryCast(s.QueryExpression, QuerySpecification)
        If qs Is Nothing OrElse qs.SelectElements.Any(Function(e) Not TypeOf e Is SelectScalarExpression) Then Return Nothing
        _od = qs.FromClause
        Return qs.SelectElements.Cast(Of SelectScalarExpression)().Select(Function(e)
                                                                               Dim ime = If(e.ColumnName?.Value, If(TypeOf e.Expression Is ColumnReferenceExpression, Nothing, ""))
                                                                               If ime Is Nothing AndAlso za Then ime = DirectCast(e.Expression, ColumnReferenceExpression).MultiPartIdentifier.Identifiers.Last().Value
                                                                               Return Tuple.Create(ime, TipIzraza(e.Expression))
                                                                           End Function).ToList()
    End Function

    Private _od As FromClause

    ''' <summary>The declared type of a column the query reads (asked of SQLite), or Nothing.</summary>
    Private Function TipKolone(c As ColumnReferenceExpression) As Kolona
        If _od Is Nothing OrElse c.ColumnType <> ColumnType.Regular Then Return Nothing
        Using cmd = _m.Komanda(_k, Me, "SELECT " & Emit(c) & " FROM " & String.Join(", ", _od.TableReferences.Select(Function(t) Emit(t))) & " LIMIT 0"), r = cmd.ExecuteReader()
            Dim t = Motor.Deklarisan(r, 0)
            If t IsNot Nothing Then Return Motor.TipIz(t)
        End Using
        ' An identity column: its declared type was kept when the table was made.
        Dim ime = c.MultiPartIdentifier.Identifiers.Last().Value
        For Each tr In Tabele(_od)
            Dim r = _m.Upit2(_k, "SELECT tip FROM __kolone WHERE objekat = $1 AND kolona = $2", tr.SchemaObject.BaseIdentifier.Value, ime)
            If r.Count > 0 Then Return Motor.TipIz(CStr(r(0)(0)))
        Next
        Return Nothing
    End Function

    Private Shared Function Tabele(od As FromClause) As List(Of NamedTableReference)
        Dim lista As New List(Of NamedTableReference)
        Dim skupi As Action(Of TableReference) = Nothing
        skupi = Sub(t)
                    If TypeOf t Is NamedTableReference Then lista.Add(DirectCast(t, NamedTableReference))
                    If TypeOf t Is JoinTableReference Then skupi(DirectCast(t, JoinTableReference).FirstTableReference) : skupi(DirectCast(t, JoinTableReference).SecondTableReference)
                End Sub
        For Each t In od.TableReferences
            skupi(t)
        Next
        Return lista
    End Function

    Private Function TipIzraza(e As ScalarExpression) As Kolona
        Select Case True
            Case TypeOf e Is ColumnReferenceExpression : Return TipKolone(DirectCast(e, ColumnReferenceExpression))
            Case TypeOf e Is IntegerLiteral : Return Motor.TipIz("int")
            Case TypeOf e Is NumericLiteral
                Dim v = DirectCast(e, NumericLiteral).Value
                ' A decimal literal is always given precision 38 here, while SQL Server takes the
                ' precision from its digits: 1.50 is decimal(3,2) there and decimal(38,2) here.
                Return Motor.TipIz("decimal(38," & If(v.Contains("."c), v.Length - v.IndexOf("."c) - 1, 0) & ")")
            Case TypeOf e Is UnaryExpression : Return TipIzraza(DirectCast(e, UnaryExpression).Expression)
            Case TypeOf e Is StringLiteral
                Dim sl = DirectCast(e, StringLiteral)
                Return Motor.TipIz(If(sl.IsNational, "nvarchar(", "varchar(") & Math.Max(1, sl.Value.Length) & ")")
            Case TypeOf e Is LeftFunctionCall : Return TipIzraza(DirectCast(e, LeftFunctionCall).Parameters(0))
            Case TypeOf e Is RightFunctionCall : Return TipIzraza(DirectCast(e, RightFunctionCall).Parameters(0))
            Case TypeOf e Is BinaryExpression
                ' SQL Server's precedence: money, then decimal, then float, then the integers.
                Dim b = DirectCast(e, BinaryExpression)
                Dim t1 = TipIzraza(b.FirstExpression), t2 = TipIzraza(b.SecondExpression)
                If t1 Is Nothing OrElse t2 Is Nothing Then Return Nothing
                Dim niske = {"varchar", "nvarchar", "char", "nchar"}
                If niske.Contains(t1.Tip) AndAlso niske.Contains(t2.Tip) Then
                    Dim n = If(t1.Tip.StartsWith("n") OrElse t2.Tip.StartsWith("n"), "nvarchar", "varchar")
                    Return Motor.TipIz(n & "(" & If(t1.Duzina < 0 OrElse t2.Duzina < 0, "max", CStr(Math.Min(t1.Duzina + t2.Duzina, If(n = "nvarchar", 4000, 8000)))) & ")")
                End If
                For Each t In {"float", "money", "decimal", "bigint", "int", "smallint", "tinyint"}
                    If t1.Tip = t OrElse t2.Tip = t Then
                        If t = "decimal" Then Return Motor.TipIz("decimal(38," & Math.Max(Math.Max(t1.Skala, t2.Skala), If(b.BinaryExpressionType = BinaryExpressionType.Divide, 6, 0)) & ")")
                        Return Motor.TipIz(t)
                    End If
                Next
                Return Nothing
            Case TypeOf e Is CastCall : Return Motor.TipIz(TekstTipa(DirectCast(e, CastCall).DataType))
            Case TypeOf e Is ConvertCall : Return Motor.TipIz(TekstTipa(DirectCast(e, ConvertCall).DataType))
            Case TypeOf e Is VariableReference : Return Kopija(_m.NadjiPromenljivu(_k, DirectCast(e, VariableReference).Name).Tip)
            Case TypeOf e Is ParenthesisExpression : Return TipIzraza(DirectCast(e, ParenthesisExpression).Expression)
            Case TypeOf e Is GlobalVariableExpression
                Select Case DirectCast(e, GlobalVariableExpression).Name.ToLowerInvariant()
                    Case "@@identity" : Return Motor.TipIz("decimal(38,0)")
                    Case "@@dbts" : Return Motor.TipIz("varbinary(8)")
                    Case "@@version" : Return Motor.TipIz("nvarchar(300)")
                    ' Every other global variable is typed int here, while in SQL Server
                    ' @@SERVERNAME is nvarchar(128) and @@SPID is smallint.
                    Case Else : Return Motor.TipIz("int")
                End Select
            Case TypeOf e Is FunctionCall
                Dim f = DirectCast(e, FunctionCall)
                Select Case f.FunctionName.Value.ToLowerInvariant()
                    Case "count", "len" : Return Motor.TipIz("int")
                    Case "count_big" : Return Motor.TipIz("bigint")
                    Case "scope_identity" : Return Motor.TipIz("decimal(38,0)")
                    Case "getdate", "dateadd" : Return Motor.TipIz("datetime")
                    Case "serverproperty" : Return Motor.TipIz("nvarchar(128)")
                    Case "isnull" : Return If(TipIzraza(f.Parameters(0)), TipIzraza(f.Parameters(1)))
                    Case "max", "min", "sum", "avg", "substring", "ltrim", "rtrim", "replace" : Return If(f.Parameters.Count > 0, TipIzraza(f.Parameters(0)), Nothing)
                End Select
        End Select
        Return Nothing
    End Function

    Private Shared Function Kopija(t As Kolona) As Kolona
        Return New Kolona With {.Tip = t.Tip, .Duzina = t.Duzina, .Preciznost = t.Preciznost, .Skala = t.Skala}
    End Function

    ' ---- SQLite side: functions, collation, errors ----

    Private Shared Function Nista(v As Object) As Boolean
        Return v Is Nothing OrElse v Is DBNull.Value
    End Function

    Private Shared ReadOnly ObrazacDatuma As New Regex("^\d{4}-\d{2}-\d{2}( \d{2}:\d{2}(:\d{2}(\.\d{1,7})?)?)?$")
    Private Shared ReadOnly Uzorci As New System.Collections.Concurrent.ConcurrentDictionary(Of String, Regex)

    ''' <summary>What every connection gets: the srv_ functions the rewriting calls, LIKE and the
    ''' collation SRV (case-insensitive, trailing spaces ignored, as SQL Server's default).</summary>
    Public Shared Sub Registruj(k As SqliteConnection)
        Dim ic = CultureInfo.InvariantCulture
        k.CreateCollation("SRV", Function(a As String, b As String) String.Compare(a.TrimEnd(" "c), b.TrimEnd(" "c), ic, CompareOptions.IgnoreCase))
        k.CreateFunction("srv_plus", Function(a As Object, b As Object) As Object
                                         If Nista(a) OrElse Nista(b) Then Return DBNull.Value
                                         If TypeOf a Is String AndAlso TypeOf b Is String Then Return CStr(a) & CStr(b)
                                         If TypeOf a Is Byte() AndAlso TypeOf b Is Byte() Then Return DirectCast(a, Byte()).Concat(DirectCast(b, Byte())).ToArray()
                                         If TypeOf a Is String AndAlso ObrazacDatuma.IsMatch(CStr(a)) Then Return Motor.Datum(a).AddDays(Convert.ToDouble(b, ic)).ToString(Motor.FormatDatuma, ic)
                                         Dim x = Motor.Broj(a), y = Motor.Broj(b)
                                         If TypeOf a Is Double OrElse TypeOf b Is Double Then Return CDbl(x + y)
                                         If x + y = Decimal.Truncate(x + y) Then Return CLng(x + y)
                                         Return CDbl(x + y)
                                     End Function)
        k.CreateFunction("srv_right", Function(s As Object, n As Object) As Object
                                          If Nista(s) OrElse Nista(n) Then Return DBNull.Value
                                          ' A negative length is clamped to 0 and gives an empty
                                          ' string here, while SQL Server's RIGHT raises an
                                          ' invalid length error.
                                          Dim t = Convert.ToString(s, ic), d = Math.Max(0, Math.Min(t.Length, Convert.ToInt32(n, ic)))
                                          Return t.Substring(t.Length - d)
                                      End Function)
        k.CreateFunction("srv_getdate", Function() DateTime.Now.ToString(Motor.FormatDatuma, ic))
        k.CreateFunction("srv_dateadd", Function(deo As String, n As Object, d As Object) As Object
                                            If Nista(n) OrElse Nista(d) Then Return DBNull.Value
                                            Dim x = Motor.Datum(d), b = Convert.ToInt32(n, ic)
                                            Select Case deo
                                                Case "year", "yy", "yyyy" : x = x.AddYears(b)
                                                Case "month", "mm", "m" : x = x.AddMonths(b)
                                                Case "day", "dd", "d", "dayofyear", "dy", "y" : x = x.AddDays(b)
                                                Case "week", "wk", "ww" : x = x.AddDays(7 * b)
                                                Case "hour", "hh" : x = x.AddHours(b)
                                                Case "minute", "mi", "n" : x = x.AddMinutes(b)
                                                Case "second", "ss", "s" : x = x.AddSeconds(b)
                                                ' Any datepart not listed adds milliseconds here. So
                                                ' DATEADD(quarter, 1, d) adds 1 ms where SQL Server
                                                ' adds three months, and weekday (dw, w) adds
                                                ' milliseconds where SQL Server adds days.
                                                Case Else : x = x.AddMilliseconds(b)
                                            End Select
                                            Return x.ToString(Motor.FormatDatuma, ic)
                                        End Function)
        k.CreateFunction("srv_cast", Function(v As Object, tip As String, stil As Object) As Object
                                         Dim t = Motor.TipIz(tip)
                                         If Nista(v) Then Return DBNull.Value
                                         Dim tekstualan = {"varchar", "nvarchar", "char", "nchar", "text", "ntext"}.Contains(t.Tip)
                                         If Not Nista(stil) AndAlso tekstualan AndAlso TypeOf v Is String AndAlso ObrazacDatuma.IsMatch(CStr(v)) Then
                                             v = Motor.Datum(v).ToString(FormatStila(Convert.ToInt32(stil, ic)), ic)
                                         ElseIf Not Nista(stil) AndAlso t.Tip = "datetime" AndAlso TypeOf v Is String Then
                                             v = DateTime.ParseExact(CStr(v).Trim(), FormatStila(Convert.ToInt32(stil, ic)), ic)
                                         End If
                                         Dim r = Motor.UTip(v, t)
                                         If tekstualan AndAlso t.Duzina > 0 AndAlso CStr(r).Length > t.Duzina Then r = CStr(r).Substring(0, t.Duzina)
                                         Return Motor.ZaSqlite(r, t)
                                     End Function)
        k.CreateFunction("srv_serverproperty", Function(ime As String) As Object
                                                   Select Case If(ime, "").ToLowerInvariant()
                                                       Case "productversion" : Return "15.0.2000.5"
                                                       Case "productlevel" : Return "RTM"
                                                       Case "edition" : Return "Express Edition (64-bit)"
                                                       Case "machinename", "servername" : Return Environment.MachineName
                                                   End Select
                                                   Return DBNull.Value
                                               End Function)
        k.CreateFunction("like", Function(u As String, t As String) As Object
                                     If u Is Nothing OrElse t Is Nothing Then Return DBNull.Value
                                     Return If(Uzorak(u).IsMatch(t), 1L, 0L)
                                 End Function)
        k.CreateFunction("like", Function(u As String, t As String, e As String) As Object
                                     If u Is Nothing OrElse t Is Nothing Then Return DBNull.Value
                                     Return If(Uzorak(u, e).IsMatch(t), 1L, 0L)
                                 End Function)
    End Sub

    Private Shared Function FormatStila(stil As Integer) As String
        ' Taking the style modulo 100 gives the two-digit-year styles the four-digit-year format.
        ' Style 4 gives dd.MM.yyyy here where SQL Server writes dd.mm.yy, and style 12 gives
        ' yyyyMMdd where SQL Server writes yymmdd.
        Select Case stil Mod 100
            Case 104 Mod 100 : Return "dd.MM.yyyy"
            Case 103 Mod 100 : Return "dd/MM/yyyy"
            Case 101 Mod 100 : Return "MM/dd/yyyy"
            Case 12 : Return "yyyyMMdd"
            Case 8 : Return "HH:mm:ss"
            Case 23 : Return "yyyy-MM-dd"
            Case 20 : Return "yyyy-MM-dd HH:mm:ss"
            Case 105 Mod 100 : Return "dd-MM-yyyy"
        End Select
        Return Motor.FormatDatuma
    End Function

    ''' <summary>A LIKE pattern (%, _, [set]) as a case-insensitive regular expression.</summary>
    Private Shared Function Uzorak(tekst As String, Optional izuzetak As String = Nothing) As Regex
        Return Uzorci.GetOrAdd(izuzetak & ChrW(0) & tekst, Function(kljuc)
                                           Dim u = tekst
                                           Dim sb As New StringBuilder("^")
                                           Dim i = 0
                                           While i < u.Length
                                               Dim c = u(i)
                                               If Not String.IsNullOrEmpty(izuzetak) AndAlso c = izuzetak(0) AndAlso i + 1 < u.Length Then
                                                   i += 1
                                                   sb.Append(Regex.Escape(u(i).ToString()))
                                               ElseIf c = "%"c Then
                                                   sb.Append(".*")
                                               ElseIf c = "_"c Then
                                                   sb.Append("."c)
                                               ElseIf c = "["c AndAlso u.IndexOf("]"c, i + 1) > i Then
                                                   Dim kraj = u.IndexOf("]"c, i + 1)
                                                   Dim skup = u.Substring(i + 1, kraj - i - 1)
                                                   sb.Append("["c).Append(If(skup.StartsWith("^"), "^" & Regex.Escape(skup.Substring(1)), Regex.Escape(skup)).Replace("\-", "-")).Append("]"c)
                                                   i = kraj
                                               Else
                                                   sb.Append(Regex.Escape(c.ToString()))
                                               End If
                                               i += 1
                                           End While
                                           Return New Regex(sb.Append("$").ToString(), RegexOptions.IgnoreCase Or RegexOptions.Singleline Or RegexOptions.CultureInvariant)
                                       End Function)
    End Function

    ''' <summary>A SQLite error as the SQL Server error for the same case.</summary>
    Public Shared Function Greska(ex As SqliteException, baza As String, vrsta As String) As Motor.GreskaSrv
        Dim m = Regex.Match(ex.Message, "^SQLite Error \d+: '(.*)'\.?$", RegexOptions.Singleline)
        Dim poruka = If(m.Success, m.Groups(1).Value, ex.Message)
        Dim g As Match
        g = Regex.Match(poruka, "^no such (table|view): (\w+\.)?(.+)$")
        If g.Success Then Return New Motor.GreskaSrv(208, "Invalid object name '" & g.Groups(3).Value & "'.")
        g = Regex.Match(poruka, "^no such column: (.+\.)?(.+)$")
        If g.Success Then Return New Motor.GreskaSrv(207, "Invalid column name '" & g.Groups(2).Value & "'.")
        g = Regex.Match(poruka, "^ambiguous column name: (.+\.)?(.+)$")
        If g.Success Then Return New Motor.GreskaSrv(209, "Ambiguous column name '" & g.Groups(2).Value & "'.")
        g = Regex.Match(poruka, "^UNIQUE constraint failed: (\w+)\.")
        ' Every UNIQUE failure becomes error 2627 on a constraint named PK_ followed by the table
        ' name. SQL Server names the real constraint, and raises 2601 instead for a duplicate in a
        ' unique index.
        If g.Success Then Return New Motor.GreskaSrv(2627, "Violation of PRIMARY KEY constraint 'PK_" & g.Groups(1).Value & "'. Cannot insert duplicate key in object 'dbo." & g.Groups(1).Value & "'.", 14)
        g = Regex.Match(poruka, "^NOT NULL constraint failed: (\w+)\.(\w+)")
        If g.Success Then Return New Motor.GreskaSrv(515, "Cannot insert the value NULL into column '" & g.Groups(2).Value & "', table '" & baza & ".dbo." & g.Groups(1).Value & "'; column does not allow nulls. " & If(vrsta, "INSERT") & " fails.")
        If poruka.StartsWith("FOREIGN KEY constraint failed", StringComparison.Ordinal) Then
            ' These messages leave out the constraint, table and column that SQL Server's error
            ' 547 names.
            Return New Motor.GreskaSrv(547, If(vrsta = "DELETE", "The DELETE statement conflicted with the REFERENCE constraint.", "The " & If(vrsta, "INSERT") & " statement conflicted with the FOREIGN KEY constraint. The conflict occurred in database """ & baza & """."))
        End If
        g = Regex.Match(poruka, "^(table|view|index|trigger) ""?(\w+)""? already exists")
        If g.Success Then Return New Motor.GreskaSrv(2714, "There is already an object named '" & g.Groups(2).Value & "' in the database.")
        If Regex.IsMatch(poruka, "^(table \w+ has \d+ columns but \d+ values were supplied|\d+ values for \d+ columns)") Then
            Return New Motor.GreskaSrv(213, "Column name or number of supplied values does not match table definition.")
        End If
        g = Regex.Match(poruka, "^no such function: (\w+)")
        If g.Success Then Return New Motor.GreskaSrv(195, "'" & g.Groups(1).Value & "' is not a recognized built-in function name.", 15)
        g = Regex.Match(poruka, "^near ""(.*)"": syntax error")
        If g.Success Then Return New Motor.GreskaSrv(102, "Incorrect syntax near '" & g.Groups(1).Value & "'.", 15)
        If poruka.StartsWith("Conversion failed", StringComparison.Ordinal) Then Return New Motor.GreskaSrv(245, poruka)
        If poruka.Contains("database is locked") Then Return New Motor.GreskaSrv(1222, "Lock request time out period exceeded.")
        Return New Motor.GreskaSrv(50000, poruka)
    End Function
End Class
