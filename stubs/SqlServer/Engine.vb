' Stand-in for SQL Server: the T-SQL that SepPdv and SqlClient send, parsed into steps and run
' on the attached databases. A batch that does not parse runs not at all.

Class Tok
    Public Kind As Char   ' w word, q [quoted] name, s string, n number, v @variable, o operator, e end
    Public Text As String
    Public Upper As String
End Class

Class SqlParser
    Private ReadOnly toks As New List(Of Tok)
    Private i As Integer

    Sub New(ByVal strSql As String)
        Dim p As Integer = 0
        While p < strSql.Length
            Dim c As Char = strSql(p)
            Dim q As Integer = p + 1
            Dim kind As Char = "o"c
            Dim strText As String = Nothing
            If Char.IsWhiteSpace(c) Then
                p += 1 : Continue While
            ElseIf c = "-"c AndAlso q < strSql.Length AndAlso strSql(q) = "-"c Then
                q = strSql.IndexOf(vbLf, p)
                p = If(q < 0, strSql.Length, q) : Continue While
            ElseIf c = "["c Then
                kind = "q"c : q = strSql.IndexOf("]"c, q)
                While q + 1 < strSql.Length AndAlso strSql(q + 1) = "]"c
                    q = strSql.IndexOf("]"c, q + 2)
                End While
                strText = strSql.Substring(p + 1, q - p - 1).Replace("]]", "]") : q += 1
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso q < strSql.Length AndAlso strSql(q) = "'"c) Then
                kind = "s"c : q = strSql.IndexOf("'"c, p) + 1
                Dim sb As New StringBuilder
                Do
                    Dim e As Integer = strSql.IndexOf("'"c, q)
                    sb.Append(strSql, q, e - q)
                    q = e + 1
                    If q < strSql.Length AndAlso strSql(q) = "'"c Then sb.Append("'"c) : q += 1 Else Exit Do
                Loop
                strText = sb.ToString()
            ElseIf Char.IsDigit(c) Then
                kind = "n"c
                While q < strSql.Length AndAlso (Char.IsDigit(strSql(q)) OrElse strSql(q) = "."c) : q += 1 : End While
            ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "@"c OrElse c = "#"c Then
                kind = If(c = "@"c, "v"c, "w"c)
                While q < strSql.Length AndAlso (Char.IsLetterOrDigit(strSql(q)) OrElse "_@#$".Contains(strSql(q))) : q += 1 : End While
            ElseIf q < strSql.Length AndAlso {"<=", ">=", "<>", "!=", "::"}.Contains(strSql.Substring(p, 2)) Then
                q += 1
            End If
            If strText Is Nothing Then strText = strSql.Substring(p, q - p)
            toks.Add(New Tok With {.Kind = kind, .Text = strText, .Upper = strText.ToUpperInvariant()})
            p = q
        End While
    End Sub

    Function ParseBatch() As List(Of Action(Of Ctx))
        Dim lst As New List(Of Action(Of Ctx))
        While i < toks.Count
            Dim st As Action(Of Ctx) = Statement()
            If st IsNot Nothing Then lst.Add(st)
        End While
        Return lst
    End Function

    Private Function Peek(Optional ByVal k As Integer = 0) As Tok
        Return If(i + k < toks.Count, toks(i + k), New Tok With {.Kind = "e"c, .Text = "", .Upper = ""})
    End Function
    Private Function NextTok() As Tok
        i += 1
        Return Peek(-1)
    End Function
    Private Function IsWord(ByVal strWord As String, Optional ByVal k As Integer = 0) As Boolean
        Return Peek(k).Kind = "w"c AndAlso Peek(k).Upper = strWord
    End Function
    Private Function Accept(ByVal strText As String) As Boolean
        If Peek().Upper = strText AndAlso (Peek().Kind = "w"c OrElse Peek().Kind = "o"c) Then i += 1 : Return True
        Return False
    End Function
    Private Sub Expect(ByVal strText As String)
        If Not Accept(strText) Then Throw Syntax()
    End Sub
    Private Function Syntax() As SqlError
        Return New SqlError(102, "Incorrect syntax near '" & Peek().Text & "'.")
    End Function

    ''' <summary>A dotted name ([a].b..c); the object is its last part.</summary>
    Private Function Name() As List(Of String)
        Dim parts As New List(Of String)
        Do
            parts.Add(If(Peek().Kind = "w"c OrElse Peek().Kind = "q"c, NextTok().Text, ""))
        Loop While Accept(".")
        If parts.Last() = "" Then Throw Syntax()
        Return parts
    End Function
    Private Function Obj() As String
        Return Name().Last()
    End Function

    ''' <summary>The object of a dotted name given as text, such as N'.[PdvCta]'.</summary>
    Shared Function ObjectName(ByVal strName As String) As String
        Return New SqlParser(strName).Obj()
    End Function

    Private Sub SkipParens()
        Expect("(")
        Dim intDepth As Integer = 1
        While intDepth > 0
            If Peek().Kind = "e"c Then Throw Syntax()
            If Accept("(") Then intDepth += 1 Else If Accept(")") Then intDepth -= 1 Else i += 1
        End While
    End Sub

    Private Function Statement() As Action(Of Ctx)
        If Accept(";") Then Return Nothing
        Dim t As Tok = NextTok()
        If t.Kind = "w"c Then
            Select Case t.Upper
                Case "USE"
                    Dim strDb As String = Obj()
                    Return Sub(c) c.Use(strDb)
                Case "IF"
                    Dim cond As Func(Of Ctx, Object) = Expr()
                    Dim st1 As Action(Of Ctx) = Statement()
                    Dim st2 As Action(Of Ctx) = If(Accept("ELSE"), Statement(), Nothing)
                    Return Sub(c)
                               Dim st As Action(Of Ctx) = If(Truthy(cond(c)), st1, st2)
                               If st IsNot Nothing Then st(c)
                           End Sub
                Case "BEGIN"
                    Dim lst As New List(Of Action(Of Ctx))
                    While Not Accept("END")
                        If Peek().Kind = "e"c Then Throw Syntax()
                        Dim st As Action(Of Ctx) = Statement()
                        If st IsNot Nothing Then lst.Add(st)
                    End While
                    Return Sub(c) lst.ForEach(Sub(st) st(c))
                Case "SELECT"
                    Dim sel As Func(Of Ctx, Boolean, DataTable) = SelectBody()
                    Return Sub(c) c.SendResult(sel(c, c.Session.FmtOnly))
                Case "SET"
                    Dim strOpt As String = NextTok().Upper
                    Dim strVal As String = NextTok().Upper
                    Return Sub(c)
                               ' Only FMTONLY has an effect. Every other SET option, such as
                               ' NOCOUNT or ANSI_NULLS, is read and then ignored, whereas SQL
                               ' Server applies it to the session. So SET NOCOUNT ON does not stop
                               ' the row counts here.
                               If strOpt = "FMTONLY" Then c.Session.FmtOnly = (strVal = "ON")
                           End Sub
                Case "ALTER"
                    Dim strDb As String
                    If Accept("DATABASE") Then
                        strDb = Obj()
                        Expect("SET") : NextTok()
                        If Accept("WITH") Then
                            While Accept("ROLLBACK") OrElse Accept("IMMEDIATE") OrElse Accept("NO_WAIT") : End While
                        End If
                    Else
                        Expect("AUTHORIZATION") : Expect("ON") : Expect("DATABASE") : Expect("::")
                        strDb = Obj()
                        Expect("TO") : Name()
                    End If
                    ' Both ALTER forms only check that the database exists. SQL Server would
                    ' change the database's state or its owner, and this stub records neither.
                    Return Sub(c) Store.Find(strDb)
                Case "DROP"
                    Expect("DATABASE")
                    Dim strDb As String = Obj()
                    Return Sub(c) Store.Drop(strDb)
                Case "CREATE"
                    Expect("DATABASE")
                    Dim strDb As String = Obj()
                    Expect("ON")
                    Dim files As New List(Of Func(Of Ctx, Object))
                    Do
                        Expect("(") : Expect("FILENAME") : Expect("=") : files.Add(Expr()) : Expect(")")
                    Loop While Accept(",")
                    Expect("FOR") : Expect("ATTACH")
                    Return Sub(c) Store.Attach(strDb, files.Select(Function(f) CStr(f(c))).ToList())
                Case "EXEC", "EXECUTE"
                    Dim strProc As String = Obj()
                    Dim args As New List(Of Func(Of Ctx, Object))
                    ' Arguments are taken by position only. A named argument such as @dbname =
                    ' N'x' parses as a comparison and then fails on the undeclared variable,
                    ' whereas SQL Server accepts named procedure parameters.
                    If "vsn".Contains(Peek().Kind) Then
                        Do : args.Add(Expr()) : Loop While Accept(",")
                    End If
                    Return Sub(c) c.Exec(strProc, args.Select(Function(a) a(c)).ToList())
                Case "DELETE"
                    Accept("FROM")
                    Dim strTable As String = Obj()
                    Dim where As Func(Of Ctx, Object) = If(Accept("WHERE"), Expr(), Nothing)
                    Return Sub(c) c.Delete(strTable, where)
                Case "UPDATE"
                    Dim strTable As String = Obj()
                    Expect("SET")
                    Dim sets As New List(Of KeyValuePair(Of String, Func(Of Ctx, Object)))
                    Do
                        Dim strCol As String = Obj()
                        Expect("=")
                        sets.Add(New KeyValuePair(Of String, Func(Of Ctx, Object))(strCol, Expr()))
                    Loop While Accept(",")
                    Dim where As Func(Of Ctx, Object) = If(Accept("WHERE"), Expr(), Nothing)
                    Return Sub(c) c.Update(strTable, sets, where)
                Case "TRUNCATE"
                    Expect("TABLE")
                    Dim strTable As String = Obj()
                    Return Sub(c) c.Truncate(strTable)
                Case "DBCC"
                    ' This stub requires RESEED with a value, whereas SQL Server also accepts
                    ' CHECKIDENT with just the table or with NORESEED. The informational message
                    ' that SQL Server returns is not sent here.
                    Expect("CHECKIDENT") : Expect("(")
                    Dim tbl As Func(Of Ctx, Object) = Expr()
                    Expect(",") : Expect("RESEED") : Expect(",")
                    Dim value As Func(Of Ctx, Object) = Expr()
                    Expect(")")
                    Return Sub(c) Store.Reseed(Store.IdentityColumn(c.Table(CStr(tbl(c)))), CLng(value(c)))
                Case "INSERT"
                    ' Only INSERT BULK is accepted. An ordinary INSERT ... VALUES or INSERT ...
                    ' SELECT, which SQL Server runs, is a syntax error here. The column list and
                    ' WITH options are skipped without being checked.
                    Expect("BULK")
                    Dim strTable As String = Obj()
                    SkipParens()
                    If Accept("WITH") Then SkipParens()
                    Return Sub(c)
                               c.Table(strTable)
                               c.Session.BulkTable = strTable
                           End Sub
            End Select
        End If
        i -= 1
        Throw Syntax()
    End Function

    ''' <summary>SELECT * or a list of expressions, FROM, WHERE and ORDER BY.</summary>
    Private Function SelectBody() As Func(Of Ctx, Boolean, DataTable)
        Dim cols As New List(Of KeyValuePair(Of String, Func(Of Ctx, Object)))
        Dim bolStar As Boolean = Accept("*")
        If Not bolStar Then
            Do
                Dim e As Func(Of Ctx, Object) = Expr()
                ' An alias is taken only after AS. SQL Server also accepts an alias written
                ' straight after the expression without AS; here that alias is left as a stray
                ' token and the batch fails.
                cols.Add(New KeyValuePair(Of String, Func(Of Ctx, Object))(If(Accept("AS"), NextTok().Text, ""), e))
            Loop While Accept(",")
        End If
        ' FROM takes a single table name. Joins, table aliases and a second table after a comma
        ' are all valid in SQL Server but end in a syntax error here.
        Dim from As List(Of String) = If(Accept("FROM"), Name(), Nothing)
        Dim where As Func(Of Ctx, Object) = If(Accept("WHERE"), Expr(), Nothing)
        Dim order As New List(Of KeyValuePair(Of Func(Of Ctx, Object), Boolean))
        If Accept("ORDER") Then
            Expect("BY")
            Do
                Dim e As Func(Of Ctx, Object) = Expr()
                Dim bolDesc As Boolean = Accept("DESC")
                If Not bolDesc Then Accept("ASC")
                order.Add(New KeyValuePair(Of Func(Of Ctx, Object), Boolean)(e, bolDesc))
            Loop While Accept(",")
        End If
        Return Function(c, bolSchemaOnly) c.Query(bolStar, cols, from, where, order, bolSchemaOnly)
    End Function

    Private Function Expr() As Func(Of Ctx, Object)
        Return Logical("OR", Function() Logical("AND", AddressOf NotExpr))
    End Function

    ''' <summary>Operands joined by OR, or by AND.</summary>
    Private Function Logical(ByVal strOp As String, ByVal operand As Func(Of Func(Of Ctx, Object))) As Func(Of Ctx, Object)
        Dim a As Func(Of Ctx, Object) = operand()
        While Accept(strOp)
            Dim l As Func(Of Ctx, Object) = a, r As Func(Of Ctx, Object) = operand()
            a = Function(c) If(strOp = "OR", Truthy(l(c)) OrElse Truthy(r(c)), Truthy(l(c)) AndAlso Truthy(r(c)))
        End While
        Return a
    End Function

    Private Function NotExpr() As Func(Of Ctx, Object)
        If Accept("NOT") Then
            Dim e As Func(Of Ctx, Object) = NotExpr()
            Return Function(c) Not Truthy(e(c))
        End If
        Dim a As Func(Of Ctx, Object) = Additive()
        For Each strOp As String In {"=", "<>", "!=", "<=", ">=", "<", ">"}
            If Accept(strOp) Then
                Dim b As Func(Of Ctx, Object) = Additive()
                Return Function(c) Compare(strOp, a(c), b(c))
            End If
        Next
        Return a
    End Function

    Private Function Additive() As Func(Of Ctx, Object)
        Dim a As Func(Of Ctx, Object) = Primary()
        While Peek().Text = "+" OrElse Peek().Text = "-"
            Dim intSign As Integer = If(NextTok().Text = "-", -1, 1)
            Dim l As Func(Of Ctx, Object) = a, r As Func(Of Ctx, Object) = Primary()
            a = Function(c) Add(l(c), r(c), intSign)
        End While
        Return a
    End Function

    Private Function Primary() As Func(Of Ctx, Object)
        Dim t As Tok = NextTok()
        Select Case t.Kind
            Case "n"c
                Dim v As Object = If(t.Text.Contains("."), CObj(Decimal.Parse(t.Text, Globalization.CultureInfo.InvariantCulture)), CObj(CInt(t.Text)))
                Return Function(c) v
            Case "s"c
                Return Function(c) t.Text
            Case "v"c
                Return Function(c) c.Variable(t.Text)
            Case "o"c
                If t.Text = "(" Then
                    Dim e As Func(Of Ctx, Object) = Expr()
                    Expect(")")
                    Return e
                ElseIf t.Text = "-" Then
                    Dim e As Func(Of Ctx, Object) = Primary()
                    Return Function(c) Add(0, e(c), -1)
                End If
            Case "w"c, "q"c
                If t.Kind = "w"c AndAlso Peek().Text = "(" Then
                    Expect("(")
                    Select Case t.Upper
                        Case "EXISTS"
                            Expect("SELECT")
                            Dim sel As Func(Of Ctx, Boolean, DataTable) = SelectBody()
                            Expect(")")
                            Return Function(c) sel(c, False).Rows.Count > 0
                        Case "DATEADD"
                            Dim strPart As String = NextTok().Upper
                            Expect(",")
                            Dim n As Func(Of Ctx, Object) = Expr()
                            Expect(",")
                            Dim d As Func(Of Ctx, Object) = Expr()
                            Expect(")")
                            Return Function(c) DateAdd(strPart, n(c), d(c))
                        Case "DAY", "MONTH", "YEAR"
                            Dim d As Func(Of Ctx, Object) = Expr()
                            Expect(")")
                            Return Function(c) DatePart(t.Upper, d(c))
                    End Select
                    i -= 1
                ElseIf t.Upper = "NULL" Then
                    Return Function(c) DBNull.Value
                Else
                    i -= 1
                    Dim strCol As String = Obj()
                    Return Function(c) c.Column(strCol)
                End If
        End Select
        i -= 1
        Throw Syntax()
    End Function

    Shared Function Truthy(ByVal v As Object) As Boolean
        Return TypeOf v Is Boolean AndAlso CBool(v)
    End Function

    Private Shared Function IsNumber(ByVal v As Object) As Boolean
        Return TypeOf v Is Integer OrElse TypeOf v Is Long OrElse TypeOf v Is Decimal OrElse TypeOf v Is Double
    End Function

    ''' <summary>Orders two values: numbers, dates, or text without case and trailing blanks.</summary>
    Shared Function CompareValues(ByVal a As Object, ByVal b As Object) As Integer
        ' Text is compared ordinally, ignoring case, after trimming trailing blanks, rather than
        ' by the column collation that SQL Server uses. Accented letters and other
        ' collation-specific orderings can therefore sort and match differently.
        If IsNumber(a) OrElse IsNumber(b) Then Return CDec(a).CompareTo(CDec(b))
        If TypeOf a Is Date OrElse TypeOf b Is Date Then Return CDate(a).CompareTo(CDate(b))
        Return String.Compare(CStr(a).TrimEnd(), CStr(b).TrimEnd(), StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function Compare(ByVal strOp As String, ByVal a As Object, ByVal b As Object) As Object
        ' A NULL operand gives False instead of SQL Server's UNKNOWN. NOT around such a comparison
        ' therefore yields True and keeps rows that SQL Server would filter out.
        If IsDBNull(a) OrElse IsDBNull(b) Then Return False
        Dim intCmp As Integer = CompareValues(a, b)
        Select Case strOp
            Case "=" : Return intCmp = 0
            Case "<>", "!=" : Return intCmp <> 0
            Case "<" : Return intCmp < 0
            Case ">" : Return intCmp > 0
            Case "<=" : Return intCmp <= 0
        End Select
        Return intCmp >= 0
    End Function

    Private Shared Function Add(ByVal a As Object, ByVal b As Object, ByVal intSign As Integer) As Object
        If IsDBNull(a) OrElse IsDBNull(b) Then Return DBNull.Value
        If TypeOf a Is String AndAlso TypeOf b Is String AndAlso intSign = 1 Then Return CStr(a) & CStr(b)
        If TypeOf a Is Integer AndAlso TypeOf b Is Integer Then Return CInt(a) + intSign * CInt(b)
        Return CDec(a) + intSign * CDec(b)
    End Function

    ''' <summary>DATEADD by days, months or years; a day that the month lacks becomes its last day.</summary>
    Private Shared Function DateAdd(ByVal strPart As String, ByVal n As Object, ByVal d As Object) As Object
        If IsDBNull(n) OrElse IsDBNull(d) Then Return DBNull.Value
        Select Case strPart
            Case "DAY", "DD", "D" : Return CDate(d).AddDays(CInt(n))
            Case "MONTH", "MM", "M" : Return CDate(d).AddMonths(CInt(n))
            Case "YEAR", "YYYY", "YY" : Return CDate(d).AddYears(CInt(n))
        End Select
        Throw New SqlError(155, "'" & strPart & "' is not a recognized dateadd option.")
    End Function

    Private Shared Function DatePart(ByVal strPart As String, ByVal d As Object) As Object
        If IsDBNull(d) Then Return DBNull.Value
        Select Case strPart
            Case "DAY" : Return CDate(d).Day
            Case "MONTH" : Return CDate(d).Month
        End Select
        Return CDate(d).Year
    End Function
End Class

''' <summary>What a running batch sees: its session, parameters and the row at hand.</summary>
Class Ctx
    Public Session As TdsSession
    Public Params As Dictionary(Of String, Object)
    Public Row As DataRow

    Function Table(ByVal strName As String) As DataTable
        Dim dt As DataTable = Store.Find(Session.Database).Data.Tables(strName)
        If dt Is Nothing Then Throw New SqlError(208, "Invalid object name '" & strName & "'.")
        Return dt
    End Function

    Function Column(ByVal strName As String) As Object
        If Row Is Nothing OrElse Not Row.Table.Columns.Contains(strName) Then Throw New SqlError(207, "Invalid column name '" & strName & "'.")
        Return Row(strName)
    End Function

    Function Variable(ByVal strName As String) As Object
        If strName.Equals("@@TRANCOUNT", StringComparison.OrdinalIgnoreCase) Then Return Session.TranCount
        If Params Is Nothing OrElse Not Params.ContainsKey(strName) Then Throw New SqlError(137, "Must declare the scalar variable """ & strName & """.")
        Return Params(strName)
    End Function

    Private Function Eval(ByVal dr As DataRow, ByVal e As Func(Of Ctx, Object)) As Object
        Row = dr
        Return e(Me)
    End Function

    Private Function Matching(ByVal dt As DataTable, ByVal where As Func(Of Ctx, Object)) As List(Of DataRow)
        Return dt.Rows.Cast(Of DataRow)().Where(Function(r) where Is Nothing OrElse SqlParser.Truthy(Eval(r, where))).ToList()
    End Function

    Sub Use(ByVal strDb As String)
        Dim db As Db = Store.Find(strDb)
        Session.Out.EnvChange(1, db.Name, Session.Database)
        Session.Database = db.Name
    End Sub

    Sub SendResult(ByVal dt As DataTable)
        Session.Out.ResultSet(dt, Session.FmtOnly)
        SendCount(If(Session.FmtOnly, 0, dt.Rows.Count))
    End Sub

    Sub SendCount(ByVal intRows As Integer)
        Session.Out.Done(Session.DoneToken, &H11, intRows)
    End Sub

    Function Query(ByVal bolStar As Boolean, ByVal cols As List(Of KeyValuePair(Of String, Func(Of Ctx, Object))), ByVal from As List(Of String),
                   ByVal where As Func(Of Ctx, Object), ByVal order As List(Of KeyValuePair(Of Func(Of Ctx, Object), Boolean)), ByVal bolSchemaOnly As Boolean) As DataTable
        Dim src As DataTable
        If from Is Nothing Then
            src = New DataTable
            src.Rows.Add()
        ElseIf from.Count > 1 AndAlso from(from.Count - 2).Equals("sys", StringComparison.OrdinalIgnoreCase) AndAlso from.Last().Equals("databases", StringComparison.OrdinalIgnoreCase) Then
            src = New DataTable
            ' This sys.databases has only the name column, while SQL Server's view has many more.
            ' A query that names any other column fails here with error 207.
            src.Columns.Add("name", GetType(String)).ExtendedProperties("SqlType") = "nvarchar(128)"
            For Each strDb As String In Store.Databases.Keys
                src.Rows.Add(strDb)
            Next
        Else
            src = Table(from.Last())
        End If
        Dim rows As IEnumerable(Of DataRow) = Matching(src, where)
        For k As Integer = order.Count - 1 To 0 Step -1
            Dim e As Func(Of Ctx, Object) = order(k).Key
            Dim cmp As Comparer(Of Object) = Comparer(Of Object).Create(Function(a, b) SqlParser.CompareValues(a, b))
            rows = If(order(k).Value, rows.OrderByDescending(Function(r) Eval(r, e), cmp), rows.OrderBy(Function(r) Eval(r, e), cmp)).ToList()
        Next
        Dim result As DataTable
        If bolStar Then
            result = src.Clone()
            For Each dr As DataRow In rows
                result.ImportRow(dr)
            Next
        Else
            result = New DataTable
            Dim values As List(Of Object()) = rows.Select(Function(r) cols.Select(Function(col) Eval(r, col.Value)).ToArray()).ToList()
            For Each col As KeyValuePair(Of String, Func(Of Ctx, Object)) In cols
                Dim intCol As Integer = result.Columns.Count
                Dim first As Object = values.Select(Function(v) v(intCol)).FirstOrDefault(Function(v) Not IsDBNull(v))
                result.Columns.Add(col.Key, If(first Is Nothing, GetType(Integer), first.GetType()))
            Next
            values.ForEach(Sub(v) result.Rows.Add(v))
        End If
        Return result
    End Function

    Sub Exec(ByVal strProc As String, ByVal args As List(Of Object))
        Select Case strProc.ToLowerInvariant()
            Case "sp_detach_db"
                Store.Detach(CStr(args(0)))
            Case "sp_tablecollations_100", "sp_tablecollations_90"
                Dim dt As New DataTable
                dt.Columns.Add("colid", GetType(Integer))
                dt.Columns.Add("name", GetType(String)).ExtendedProperties("SqlType") = "nvarchar(128)"
                dt.Columns.Add("tds_collation", GetType(Byte())).ExtendedProperties("SqlType") = "varbinary(5)"
                dt.Columns.Add("collation_name", GetType(String)).ExtendedProperties("SqlType") = "nvarchar(128)"
                For Each col As DataColumn In Table(SqlParser.ObjectName(CStr(args(0)))).Columns
                    Dim bolText As Boolean = col.DataType Is GetType(String)
                    dt.Rows.Add(col.Ordinal + 1, col.ColumnName, If(bolText, CObj(SqlType.Collation), DBNull.Value),
                                If(bolText, CObj(SqlType.CollationName), DBNull.Value))
                Next
                SendResult(dt)
            Case Else
                ' Only sp_detach_db and the two sp_tablecollations procedures exist here. Any
                ' other system procedure that SQL Server provides gives error 2812.
                Throw New SqlError(2812, "Could not find stored procedure '" & strProc & "'.")
        End Select
    End Sub

    Sub Delete(ByVal strTable As String, ByVal where As Func(Of Ctx, Object))
        Dim dt As DataTable = Table(strTable)
        If Session.FmtOnly Then Return
        Dim rows As List(Of DataRow) = Matching(dt, where)
        rows.ForEach(Sub(r) r.Delete())
        dt.AcceptChanges()
        SendCount(rows.Count)
    End Sub

    ''' <summary>Every new value of a row is worked out from its old values before any is set.</summary>
    Sub Update(ByVal strTable As String, ByVal sets As List(Of KeyValuePair(Of String, Func(Of Ctx, Object))), ByVal where As Func(Of Ctx, Object))
        Dim dt As DataTable = Table(strTable)
        If Session.FmtOnly Then Return
        Dim rows As List(Of DataRow) = Matching(dt, where)
        For Each dr As DataRow In rows
            Dim values As Object() = sets.Select(Function(s) Eval(dr, s.Value)).ToArray()
            For k As Integer = 0 To sets.Count - 1
                If Not dt.Columns.Contains(sets(k).Key) Then Throw New SqlError(207, "Invalid column name '" & sets(k).Key & "'.")
                dr(sets(k).Key) = values(k)
            Next
        Next
        dt.AcceptChanges()
        SendCount(rows.Count)
    End Sub

    Sub Truncate(ByVal strTable As String)
        Dim dt As DataTable = Table(strTable)
        dt.Rows.Clear()
        Dim col As DataColumn = Store.IdentityColumn(dt)
        If col IsNot Nothing Then col.ExtendedProperties("IdentCurrent") = ""
    End Sub
End Class
