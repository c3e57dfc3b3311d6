' Stand-in for SQL Server (SQLite-backed): the rewriter that turns the T-SQL the product writes into SQLite SQL.
' A statement is masked first (string literals become 'N' placeholders, comments are dropped), then each
' rule of Rules runs in order, then the literals are put back. One rule = one function or one regex.

Namespace SqlServerStandIn

    ''' <summary>One rewrite step over a masked statement.</summary>
    Public Delegate Function RewriteRule(sql As String, rw As SqlRewriter) As String

    Public Class SqlRewriter
        Private Const Lit As String = "'\x01\d+'"
        Private Const Opt As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline

        ''' <summary>The rules, run in this order. Add a rule here.</summary>
        Public Shared ReadOnly Rules As New List(Of RewriteRule) From {
            AddressOf Brackets,
            RegexRule("\bN(?=" & Lit & ")", ""),
            RegexRule("\bish_dox\.", "TORTERIO_DOX."),
            RegexRule("\bdbo\.", ""),
            RegexRule("\bwith\s*\(\s*nolock\s*\)", ""),
            RegexRule("\bscope_identity\s*\(\s*\)|@@identity\b", "last_insert_rowid()"),
            RegexRule("\binformation_schema\.tables\b", "INFORMATION_SCHEMA_TABLES"),
            AddressOf TempViewNames,
            AddressOf SplitString,
            RegexRule("([\w.""]+)\.value\s*\(", "tsql_xmlvalue($1, "),
            RegexRule("\bconvert\s*\(\s*(\w+(?:\s*\(\s*(?:\d+|max)\s*(?:,\s*\d+\s*)?\))?)\s*,", "tsql_convert('$1', "),
            AddressOf Cast,
            RegexRule("\bisnull\s*\(", "ifnull("),
            RegexRule("\bleft\s*\(", "tsql_left("),
            RegexRule("\bright\s*\(", "tsql_right("),
            AddressOf Top,
            AddressOf CreateTable,
            RegexRule("^\s*create\s+(unique\s+)?index\s+(\w+)\s+on\s+(\w+)\.", "CREATE $1INDEX $3.$2 ON "),
            AddressOf SchemaFunctions,
            AddressOf Plus,
            AddressOf ColumnNames
        }

        ''' <summary>SQLite reserved words that need quotes when a [bracketed] name uses them.</summary>
        Private Shared ReadOnly Reserved As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "add", "all", "alter", "and", "as", "autoincrement", "between", "case", "check", "collate", "commit",
            "constraint", "create", "default", "deferrable", "delete", "distinct", "drop", "else", "escape", "except",
            "exists", "foreign", "from", "group", "having", "in", "index", "insert", "intersect", "into", "is", "isnull",
            "join", "key", "limit", "not", "nothing", "notnull", "null", "on", "or", "order", "primary", "references",
            "returning", "select", "set", "table", "then", "to", "transaction", "union", "unique", "update", "using",
            "values", "when", "where", "window", "left", "right", "cross", "inner", "outer", "natural", "full"}

        ''' <summary>Functions whose result is a string, for the + rule.</summary>
        Private Shared ReadOnly StringFunctions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "tsql_left", "tsql_right", "substring", "substr", "replace", "lower", "upper", "ltrim", "rtrim", "trim",
            "concat", "format", "tsql_xmlvalue", "reverse", "newid", "char", "nchar", "space", "str"}

        Private ReadOnly _literals As New List(Of String)
        Private ReadOnly _conn As SqlServerStandInConnection
        Private ReadOnly _stringParams As ICollection(Of String)

        Public Sub New(conn As SqlServerStandInConnection, stringParams As ICollection(Of String))
            _conn = conn
            _stringParams = If(stringParams, New List(Of String))
        End Sub

        Public Function Rewrite(sql As String) As String
            Dim s = Mask(sql)
            For Each rule In Rules
                s = rule(s, Me)
            Next
            Return Unmask(s)
        End Function

        ''' <summary>Splits a batch into statements at ';', GO lines and, at paren depth 0, before the given keywords.</summary>
        Public Shared Function SplitStatements(sql As String, keywords As String) As List(Of String)
            Dim rw As New SqlRewriter(Nothing, Nothing)
            Dim s = Regex.Replace(rw.Mask(sql), "^\s*go\s*$", ";", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
            Dim kw As New Regex("\G(?:" & keywords & ")\b", RegexOptions.IgnoreCase)
            Dim parts As New List(Of String)
            Dim depth = 0, start = 0
            For i = 0 To s.Length
                Dim cut = i = s.Length
                If Not cut Then
                    Dim c = s(i)
                    If c = "("c Then depth += 1
                    If c = ")"c Then depth -= 1
                    cut = depth = 0 AndAlso (c = ";"c OrElse (i > start AndAlso Not IsWordChar(s(i - 1)) AndAlso s(i - 1) <> "["c AndAlso
                        kw.IsMatch(s, i) AndAlso Not Regex.IsMatch(s.Substring(start, i - start), "\b(union|all|except|intersect|after)\s*$|^\s*with\b|^\s*insert\b(?!.*\bvalues\b)", RegexOptions.IgnoreCase Or RegexOptions.Singleline)))
                End If
                If cut Then
                    Dim part = rw.Unmask(s.Substring(start, i - start)).Trim()
                    If part <> "" Then parts.Add(part)
                    start = If(i < s.Length AndAlso s(i) = ";"c, i + 1, i)
                End If
            Next
            Return parts
        End Function

        ''' <summary>Names of the result columns that SQL Server types bit: items of the first select list made only of
        ''' CONVERT(bit, ...) values, alone or as every result of a CASE.</summary>
        Public Shared Function BitColumns(sql As String) As HashSet(Of String)
            Dim result As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim m = Regex.Match(sql, "^\s*select\s+(?:distinct\s+)?", Opt)
            If Not m.Success OrElse Not sql.Contains("tsql_convert('bit'") Then Return result
            Dim listEnd As New Regex("\G\s+from\b", Opt)
            Dim depth = 0, start = m.Length
            For i = m.Length To sql.Length
                Dim atEnd = i = sql.Length OrElse (depth = 0 AndAlso listEnd.IsMatch(sql, i))
                If atEnd OrElse (depth = 0 AndAlso sql(i) = ","c) Then
                    Dim item = Regex.Match(sql.Substring(start, i - start), "^(.*?)\s+(?:as\s+)?(\w+)\s*$", Opt)
                    Dim expr = Regex.Replace(item.Groups(1).Value, "\bwhen\b.*?\bthen\b", " ", Opt)
                    If item.Success AndAlso expr.Contains("tsql_convert") AndAlso Regex.IsMatch(expr, "^(?:\s|\b(?:case|else|end)\b|tsql_convert\('bit',[^()]*\))*$", Opt) Then result.Add(item.Groups(2).Value)
                    If atEnd Then Exit For
                    start = i + 1
                ElseIf sql(i) = "("c Then
                    depth += 1
                ElseIf sql(i) = ")"c Then
                    depth -= 1
                End If
            Next
            Return result
        End Function

        ' ---- masking ----

        Private Function Mask(sql As String) As String
            Dim sb As New StringBuilder
            Dim i = 0
            While i < sql.Length
                If sql(i) = "'"c Then
                    Dim j = i + 1
                    While j < sql.Length AndAlso Not (sql(j) = "'"c AndAlso (j + 1 >= sql.Length OrElse sql(j + 1) <> "'"c))
                        j += If(sql(j) = "'"c, 2, 1)
                    End While
                    _literals.Add(sql.Substring(i, Math.Min(j + 1, sql.Length) - i))
                    sb.Append("'" & ChrW(1) & (_literals.Count - 1) & "'")
                    i = j + 1
                ElseIf sql(i) = "-"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "-"c Then
                    Dim j = sql.IndexOf(ControlChars.Lf, i)
                    i = If(j < 0, sql.Length, j)
                    sb.Append(" ")
                ElseIf sql(i) = "/"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "*"c Then
                    Dim j = sql.IndexOf("*/", i + 2)
                    i = If(j < 0, sql.Length, j + 2)
                    sb.Append(" ")
                Else
                    sb.Append(sql(i))
                    i += 1
                End If
            End While
            Return sb.ToString()
        End Function

        ''' <summary>Puts the masked literals back into a piece of rewritten text.</summary>
        Public Function Unmask(s As String) As String
            Return Regex.Replace(s, Lit, Function(m) _literals(CInt(m.Value.Substring(2, m.Value.Length - 3))))
        End Function

        ' ---- helpers for rules ----

        Public Shared Function RegexRule(pattern As String, replacement As String) As RewriteRule
            Dim rx As New Regex(pattern, Opt)
            Return Function(sql, rw) rx.Replace(sql, replacement)
        End Function

        Private Shared Function IsWordChar(c As Char) As Boolean
            Return Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "@"c OrElse c = "."c OrElse c = """"c
        End Function

        ''' <summary>Index of the parenthesis closing the one at 'open'; when 'open' is no parenthesis, of the first
        ''' unmatched ')' or ';' at or after it (the end of that scope); the text's length when there is none.</summary>
        Public Shared Function CloseParen(s As String, open As Integer) As Integer
            Dim depth = 0
            For i = open To s.Length - 1
                Select Case s(i)
                    Case "("c
                        depth += 1
                    Case ")"c
                        depth -= 1
                        If depth = 0 AndAlso s(open) = "("c OrElse depth < 0 Then Return i
                    Case ";"c
                        If depth = 0 Then Return i
                End Select
            Next
            Return s.Length
        End Function

        Private Shared Function OpenParen(s As String, close As Integer) As Integer
            Dim depth = 0
            For i = close To 0 Step -1
                If s(i) = ")"c Then depth += 1
                If s(i) = "("c Then depth -= 1
                If depth = 0 Then Return i
            Next
            Return 0
        End Function

        ' ---- rules ----

        ''' <summary>[name] to name, or "name" when it is no plain word or an SQLite keyword.</summary>
        Private Shared Function Brackets(sql As String, rw As SqlRewriter) As String
            ' A closing bracket escaped as ]] inside a T-SQL bracketed name is not recognised
            ' here; the match stops at the first ].
            Return Regex.Replace(sql, "\[([^\]]*)\]", Function(m) If(Regex.IsMatch(m.Groups(1).Value, "^\w+$") AndAlso Not Reserved.Contains(m.Groups(1).Value),
                                                                    m.Groups(1).Value, """" & m.Groups(1).Value & """"))
        End Function

        ''' <summary>schema.view to view for the views kept as temp views (they cross databases).</summary>
        Private Shared Function TempViewNames(sql As String, rw As SqlRewriter) As String
            If rw._conn Is Nothing OrElse rw._conn.TempViews.Count = 0 Then Return sql
            Return Regex.Replace(sql, "\b(\w+)\.(\w+)\b", Function(m) If(rw._conn.TempViews.Contains(m.Value), m.Groups(2).Value, m.Value))
        End Function

        ''' <summary>spSplitString(x, sep) as a table: a subquery over json_each, or a join for CROSS APPLY (its column PNR becomes alias.value).</summary>
        Private Shared Function SplitString(sql As String, rw As SqlRewriter) As String
            Dim rx As New Regex("(\bcross\s+apply\s+)?\bspSplitString\s*\(", Opt)
            Dim m = rx.Match(sql)
            While m.Success
                Dim close = CloseParen(sql, m.Index + m.Length - 1)
                Dim call_ = "json_each(tsql_splitjson(" & sql.Substring(m.Index + m.Length, close - m.Index - m.Length) & "))"
                If m.Groups(1).Success Then
                    Dim alias_ = Regex.Match(sql.Substring(close + 1), "^\s+(?:as\s+)?(?!(?:where|on|join|inner|left|cross|order|group)\b)(\w+)", Opt)
                    Dim name = If(alias_.Success, alias_.Groups(1).Value, "spSplitString")
                    sql = sql.Substring(0, m.Index) & "JOIN " & call_ & " AS " & name & sql.Substring(close + 1 + alias_.Length)
                    sql = Regex.Replace(sql, "(?<![\w.])PNR\b", name & ".value", RegexOptions.IgnoreCase)
                Else
                    sql = sql.Substring(0, m.Index) & "(SELECT value AS PNR FROM " & call_ & ")" & sql.Substring(close + 1)
                End If
                m = rx.Match(sql)
            End While
            Return sql
        End Function

        ''' <summary>CAST(x AS type) to tsql_convert('type', x).</summary>
        Private Shared Function Cast(sql As String, rw As SqlRewriter) As String
            Dim rx As New Regex("\bcast\s*\(", Opt)
            Dim m = rx.Match(sql)
            While m.Success
                Dim close = CloseParen(sql, m.Index + m.Length - 1)
                Dim inner = sql.Substring(m.Index + m.Length, close - m.Index - m.Length)
                Dim asPos = -1
                For Each a As Match In Regex.Matches(inner, "\sas\s", RegexOptions.IgnoreCase)
                    If inner.Substring(0, a.Index).Count(Function(c) c = "("c) = inner.Substring(0, a.Index).Count(Function(c) c = ")"c) Then asPos = a.Index
                Next
                If asPos < 0 Then Exit While
                sql = sql.Substring(0, m.Index) & "tsql_convert('" & inner.Substring(asPos + 4).Trim() & "', " & inner.Substring(0, asPos) & ")" & sql.Substring(close + 1)
                m = rx.Match(sql)
            End While
            Return sql
        End Function

        ''' <summary>SELECT [DISTINCT] TOP n ... to SELECT [DISTINCT] ... LIMIT n (at the end of that select's scope).</summary>
        Private Shared Function Top(sql As String, rw As SqlRewriter) As String
            Dim rx As New Regex("\bselect(\s+distinct)?\s+top\s*\(?\s*(\d+|@\w+)\s*\)?(\s+percent)?\s", Opt)
            Dim m = rx.Match(sql)
            While m.Success
                Dim after = m.Index + m.Length
                Dim scopeEnd = CloseParen(sql, after)
                ' With PERCENT, no LIMIT is added and every row comes back, whereas SQL Server
                ' returns that percentage of the rows; for example, select top 10 percent * from t
                ' becomes select * from t.
                sql = sql.Substring(0, m.Index) & "select" & m.Groups(1).Value & " " & sql.Substring(after, scopeEnd - after) &
                      If(m.Groups(3).Success, "", " LIMIT " & m.Groups(2).Value) & sql.Substring(scopeEnd)
                m = rx.Match(sql)
            End While
            Return sql
        End Function

        ''' <summary>CREATE TABLE / INDEX: (max), collations, filegroups, index options, clustered; identity (a trigger fills it
        ''' from rowid); text and uniqueidentifier columns compare case-insensitively as under SQL Server's usual collation.</summary>
        Private Shared Function CreateTable(sql As String, rw As SqlRewriter) As String
            If Not Regex.IsMatch(sql, "^\s*create\s+(table|(unique\s+)?((non)?clustered\s+)?index)\b", Opt) Then Return sql
            ' An explicit COLLATE, even a case-sensitive one, is removed here, and text columns
            ' then get NOCASE further down regardless.
            sql = Regex.Replace(sql, "\(\s*max\s*\)|\bcollate\s+\w+|\b(?:non)?clustered\b|\browguidcol\b|\b(?:textimage_)?on\s+""?primary""?(?!\s+key)|\bwith\s*\(\s*\w+\s*=[^)]*\)", "", Opt)
            Dim t = Regex.Match(sql, "^\s*create\s+table\s+(?:(\w+)\.)?(""[^""]+""|\w+)", Opt)
            If Not t.Success Then Return sql
            ' Only the declared type changes; nothing here rounds values the way SQL Server rounds
            ' smalldatetime to the minute.
            sql = Regex.Replace(sql, "\b(smalldatetime|datetime2)\b", "datetime", Opt)
            sql = Regex.Replace(sql, "\breferences\s+\w+\.", "REFERENCES ", Opt)
            sql = Regex.Replace(sql, "\bdefault\s+(\w+\s*\([^()]*\))", "DEFAULT ($1)", Opt)
            ' Defaults with SQLite's own functions only, so that rows can be added with the sqlite3 shell as well.
            sql = Regex.Replace(sql, "\bgetdate\s*\(\s*\)", "strftime('%Y-%m-%d %H:%M:%f', 'now', 'localtime')", Opt)
            ' The default gives lowercase text, whereas SQL Server shows a uniqueidentifier
            ' converted to text in uppercase; comparisons still match through the NOCASE collation
            ' added below.
            sql = Regex.Replace(sql, "\bnewid\s*\(\s*\)", "lower(hex(randomblob(4)) || '-' || hex(randomblob(2)) || '-4' || substr(hex(randomblob(2)), 2) || '-' || " &
                                "substr('89ab', 1 + abs(random()) % 4, 1) || substr(hex(randomblob(2)), 2) || '-' || hex(randomblob(6)))", Opt)
            ' SQLite's NOCASE folds only ASCII letters, so 'Ä' and 'ä' differ here, while SQL
            ' Server's case-insensitive collations treat them as equal.
            sql = Regex.Replace(sql, "(?<=[(,]\s*(?:""[^""]+""|\w+)\s+)(?:n?varchar|n?char|n?text|sysname|uniqueidentifier)\b(\s*\(\s*\d+\s*\))?", "$0 COLLATE NOCASE", Opt)
            ' The seed and increment of IDENTITY(seed, step) are matched but unused: the trigger
            ' copies the rowid, so IDENTITY(100, 5) in an empty table still numbers rows 1, 2, 3.
            ' Explicit values are kept without SQL Server's IDENTITY_INSERT setting.
            Dim id = Regex.Match(sql, "(?<col>""[^""]+""|\w+)(?<type>\s+\w+)(\s+not\s+null)?\s+identity\s*\(\s*\d+\s*,\s*\d+\s*\)(\s+not\s+null)?", Opt)
            If id.Success Then
                Dim col = id.Groups("col").Value, table = t.Groups(2).Value.Trim(""""c)
                sql = sql.Substring(0, id.Index) & col & id.Groups("type").Value & sql.Substring(id.Index + id.Length) & ";" & vbLf &
                      "CREATE TRIGGER " & If(t.Groups(1).Success, t.Groups(1).Value & ".", "") & """" & table & "_identity"" AFTER INSERT ON """ & table &
                      """ WHEN NEW." & col & " IS NULL BEGIN UPDATE """ & table & """ SET " & col & " = NEW.rowid WHERE rowid = NEW.rowid; END"
            End If
            Return sql
        End Function

        ''' <summary>schema.function( to function( for the attached schemas (the stand-in's functions are registered without schema).</summary>
        Private Shared Function SchemaFunctions(sql As String, rw As SqlRewriter) As String
            If rw._conn Is Nothing Then Return sql
            Return Regex.Replace(sql, "(?<!\b(?:into|table)\s+)\b(\w+)\.(\w+)(?=\s*\()", Function(m) If(rw._conn.Schemas.ContainsKey(m.Groups(1).Value), m.Groups(2).Value, m.Value), Opt)
        End Function

        ''' <summary>Each plain column of the outer select list named as the list writes it (a.NAME AS "NAME"): SQL Server
        ''' names the result column so, SQLite after the table's column.</summary>
        Private Shared Function ColumnNames(sql As String, rw As SqlRewriter) As String
            Dim m = Regex.Match(sql, "^\s*select\s+(?:distinct\s+)?", Opt)
            If Not m.Success Then Return sql
            Dim listEnd As New Regex("\G\s+from\b", Opt)
            Dim bounds As New List(Of Integer) From {m.Length}
            Dim depth = 0
            For i = m.Length To sql.Length
                If i = sql.Length OrElse (depth = 0 AndAlso listEnd.IsMatch(sql, i)) Then
                    bounds.Add(i + 1)
                    Exit For
                End If
                If sql(i) = "("c Then depth += 1
                If sql(i) = ")"c Then depth -= 1
                If depth = 0 AndAlso sql(i) = ","c Then bounds.Add(i + 1)
            Next
            For k = bounds.Count - 2 To 0 Step -1
                Dim itemEnd = bounds(k + 1) - 1
                Dim col = Regex.Match(sql.Substring(bounds(k), itemEnd - bounds(k)), "^\s*(?:\w+\.)?(""?)(\w+)\1\s*$")
                If col.Success Then sql = sql.Substring(0, itemEnd) & " AS """ & col.Groups(2).Value & """" & sql.Substring(itemEnd)
            Next
            Return sql
        End Function

        ''' <summary>a + b to a || b where an operand is a string: a literal, a string function, a string column or string parameter.</summary>
        Private Shared Function Plus(sql As String, rw As SqlRewriter) As String
            For i = sql.Length - 1 To 0 Step -1
                ' The choice rests on the operands' text, not their types: '1' + 2, which SQL
                ' Server evaluates as 3 because int ranks above varchar, becomes '1' || 2 and
                ' gives '12'.
                If sql(i) = "+"c AndAlso (rw.IsString(LeftOperand(sql, i)) OrElse rw.IsString(RightOperand(sql, i))) Then
                    sql = sql.Substring(0, i) & "||" & sql.Substring(i + 1)
                End If
            Next
            Return sql
        End Function

        Private Shared Function LeftOperand(s As String, plus As Integer) As String
            Dim j = plus - 1
            While j >= 0 AndAlso Char.IsWhiteSpace(s(j)) : j -= 1 : End While
            If j < 0 Then Return ""
            Dim e = j
            If s(j) = "'"c Then
                j = s.LastIndexOf("'"c, j - 1)
            ElseIf s(j) = ")"c Then
                j = OpenParen(s, j) - 1
                While j >= 0 AndAlso IsWordChar(s(j)) : j -= 1 : End While
                j += 1
            Else
                While j >= 0 AndAlso IsWordChar(s(j)) : j -= 1 : End While
                j += 1
            End If
            Return If(j < 0 OrElse j > e, "", s.Substring(j, e - j + 1))
        End Function

        Private Shared Function RightOperand(s As String, plus As Integer) As String
            Dim j = plus + 1
            While j < s.Length AndAlso Char.IsWhiteSpace(s(j)) : j += 1 : End While
            If j >= s.Length Then Return ""
            Dim b = j
            If s(j) = "'"c Then
                j = s.IndexOf("'"c, j + 1)
            Else
                While j < s.Length AndAlso IsWordChar(s(j)) : j += 1 : End While
                Dim k = j
                While k < s.Length AndAlso Char.IsWhiteSpace(s(k)) : k += 1 : End While
                j = If(k < s.Length AndAlso s(k) = "("c, CloseParen(s, k), j - 1)
            End If
            Return If(j < b OrElse j >= s.Length, "", s.Substring(b, j - b + 1))
        End Function

        Private Function IsString(operand As String) As Boolean
            If operand = "" Then Return False
            If operand.StartsWith("'") Then Return True
            Dim p = operand.IndexOf("("c)
            If p >= 0 Then
                Dim name = operand.Substring(0, p).Trim(), inner = operand.Substring(p)
                If name = "" Then Return inner.Contains("'") OrElse inner.Contains("||")
                If name.Equals("tsql_convert", StringComparison.OrdinalIgnoreCase) Then Return Regex.IsMatch(inner, "^\(\s*'(n?varchar|n?char|n?text|sysname)", RegexOptions.IgnoreCase)
                If Regex.IsMatch(name, "^(ifnull|coalesce)$", RegexOptions.IgnoreCase) Then Return inner.Contains("'")
                Return StringFunctions.Contains(name)
            End If
            Dim last = operand.Substring(operand.LastIndexOf("."c) + 1).Trim(""""c)
            If last.StartsWith("@") Then Return _stringParams.Contains(last)
            Return _conn IsNot Nothing AndAlso _conn.StringColumns.Contains(last)
        End Function

    End Class

End Namespace
