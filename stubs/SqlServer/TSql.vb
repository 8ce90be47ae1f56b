' Part of the SQL Server stand-in (hands everything on to PostgreSQL): rewrites the T-SQL that the program and
' NHibernate's MsSql2012Dialect send into PostgreSQL's, token by token. Names in brackets or quotes become
' lower-case quoted names (PostgreSQL folds the bare ones the same way), the schema dbo goes (everything lives
' in public), and the T-SQL functions, TOP, EXEC, sp_rename, FOR XML PATH, N'..' and the T-SQL types in DDL get
' their PostgreSQL forms. Statements that T-SQL runs together without a semicolon get one.
Friend Module TSql

    Private Enum TokKind
        Space
        Str
        Ident
        Word
        Num
        Sym
    End Enum

    Private Class Tok
        Public Kind As TokKind
        Public Text As String
        Public Sub New(kind As TokKind, text As String)
            Me.Kind = kind
            Me.Text = text
        End Sub
        Public Function [Is](ParamArray words As String()) As Boolean
            Return Kind = TokKind.Word AndAlso words.Contains(Text.ToLowerInvariant())
        End Function
        Public Function IsSym(s As String) As Boolean
            Return Kind = TokKind.Sym AndAlso Text = s
        End Function
    End Class

    Private ReadOnly Keywords As String() = {"select", "from", "where", "and", "or", "not", "on", "by", "set", "when", "then", "else",
        "join", "in", "is", "order", "group", "having", "values", "into", "update", "delete", "insert", "distinct", "top", "case",
        "end", "return", "exists", "union", "all", "like", "between", "null", "exec", "execute"}

    Public Function Rewrite(sql As String) As String
        Dim t = Tokenize(sql)
        ' [dbo].[X] is X
        For d = t.Count - 2 To 0 Step -1
            If (t(d).Kind = TokKind.Ident OrElse t(d).Kind = TokKind.Word) AndAlso t(d).Text.Trim(""""c).ToLowerInvariant() = "dbo" AndAlso t(d + 1).IsSym(".") Then
                t.RemoveRange(d, 2)
            End If
        Next
        ' A batch that is only a (bracketed) procedure name runs it.
        Dim sig = t.Where(Function(x) x.Kind <> TokKind.Space AndAlso Not x.IsSym(";")).ToList()
        If sig.Count > 0 AndAlso sig.All(Function(x) x.Kind = TokKind.Ident OrElse x.IsSym(".")) Then
            Return "SELECT * FROM " & String.Concat(sig.Select(Function(x) x.Text)) & "()"
        End If
        ForXml(t)
        SplitStatements(t)
        Dim i = -1
        While i + 1 < t.Count
            i += 1
            Dim w = t(i)
            If w.Kind <> TokKind.Word Then Continue While
            Dim lw = w.Text.ToLowerInvariant()
            If lw.StartsWith("@") Then w.Text = lw
            Dim n = NextSig(t, i)
            Dim nextIsParen = n >= 0 AndAlso t(n).IsSym("(")
            Select Case lw
                Case "count_big", "isnull", "newid", "scope_identity", "len", "format"
                    If nextIsParen Then w.Text = If(lw = "count_big", "count", If(lw = "isnull", "coalesce", If(lw = "newid", "gen_random_uuid", If(lw = "len", "length", If(lw = "format", "tds_format", "lastval")))))
                Case "getdate", "sysdatetime", "getutcdate"
                    If nextIsParen Then
                        w.Text = If(lw = "getutcdate", "(now() at time zone 'utc')", "localtimestamp")
                        RemoveParens(t, n)
                    End If
                Case "@@identity", "@@version"
                    w.Text = If(lw = "@@identity", "lastval()", "version()")
                Case "information_schema"
                    ' Its PostgreSQL namesake lists the catalogue's own tables and calls dbo public (Compat.sql).
                    If n >= 0 AndAlso t(n).IsSym(".") AndAlso NextSig(t, n) > 0 AndAlso t(NextSig(t, n)).Is("tables") Then
                        w.Text = "sys.information_schema_tables"
                        t(n).Text = ""
                        t(NextSig(t, n)).Text = ""
                    End If
                Case "datepart", "datediff"
                    ' The date part is a bare word in T-SQL; the stand-in's functions (Compat.sql) take it as text.
                    Dim a = If(nextIsParen, NextSig(t, n), -1)
                    If a >= 0 AndAlso t(a).Kind = TokKind.Word Then t(a).Text = "'" & t(a).Text.ToLowerInvariant() & "'"
                Case "like"
                    ' SQL Server's collation (Latin1_General, case-insensitive) compares patterns ignoring case.
                    w.Text = "ILIKE"
                Case "top"
                    Top(t, i)
                Case "alter"
                    AlterColumn(t, i)
                Case "exec", "execute"
                    Dim p = PrevSig(t, i)
                    If p < 0 OrElse t(p).IsSym(";") Then Exec(t, i)
                Case Else
                    DataType(t, i, lw)
            End Select
        End While
        Return String.Concat(t.Select(Function(x) x.Text))
    End Function

    ''' <summary>
    ''' A batch that builds a statement as text and runs it (DECLARE @sql ...; SET @sql = ...; EXEC(@sql)), as the
    ''' install tool does for CREATE, ALTER and DROP DATABASE: the statement it runs, else Nothing.
    ''' </summary>
    Public Function EvaluateDynamic(sql As String, args As IDictionary(Of String, Object)) As String
        If Not Text.RegularExpressions.Regex.IsMatch(sql, "EXEC(UTE)?\s*\(\s*@\w+\s*\)\s*;?\s*$", Text.RegularExpressions.RegexOptions.IgnoreCase) Then Return Nothing
        Dim vars As New Dictionary(Of String, Object)(args, StringComparer.OrdinalIgnoreCase)
        Dim t = Tokenize(sql).Where(Function(x) x.Kind <> TokKind.Space).ToList()
        Dim i = 0
        While i < t.Count
            If t(i).Is("declare", "set") AndAlso i + 1 < t.Count Then
                Dim name = t(i + 1).Text
                i += 2
                While i < t.Count AndAlso Not t(i).IsSym("=") AndAlso Not t(i).IsSym(";") : i += 1 : End While
                If i < t.Count AndAlso t(i).IsSym("=") Then
                    i += 1
                    vars(name) = Expression(t, i, vars)
                End If
            ElseIf t(i).Is("exec", "execute") Then
                Return CStr(vars(t(i + 2).Text))
            End If
            i += 1
        End While
        Return Nothing
    End Function

    ''' <summary>A string expression: literals, variables, QUOTENAME, CHAR, CONCAT and REPLACE joined by +.</summary>
    Private Function Expression(t As List(Of Tok), ByRef i As Integer, vars As Dictionary(Of String, Object)) As String
        Dim result = ""
        Do
            Dim x = t(i)
            Dim value As String
            If x.Kind = TokKind.Str Then
                value = x.Text.Substring(1, x.Text.Length - 2).Replace("''", "'")
                i += 1
            ElseIf x.Kind = TokKind.Word AndAlso x.Text.StartsWith("@") Then
                value = Convert.ToString(vars(x.Text))
                i += 1
            ElseIf x.Kind = TokKind.Num Then
                value = x.Text
                i += 1
            Else
                Dim fn = x.Text.ToLowerInvariant()
                Dim fnArgs As New List(Of String)
                i += 1
                Do
                    i += 1
                    fnArgs.Add(Expression(t, i, vars))
                Loop While t(i).IsSym(",")
                i += 1
                value = If(fn = "quotename", "[" & fnArgs(0).Replace("]", "]]") & "]",
                        If(fn = "char", ChrW(CInt(fnArgs(0))).ToString(),
                        If(fn = "replace", fnArgs(0).Replace(fnArgs(1), fnArgs(2)), String.Concat(fnArgs))))
            End If
            result &= value
            If i < t.Count AndAlso t(i).IsSym("+") Then i += 1 Else Exit Do
        Loop
        Return result
    End Function

    ''' <summary>
    ''' A batch of IF cond statement [ELSE IF cond statement]... [ELSE statement], as the install tool sends: its
    ''' branches as (condition, statement) pairs, the condition of a last ELSE being Nothing; else Nothing.
    ''' </summary>
    Public Function IfBranches(sql As String) As List(Of KeyValuePair(Of String, String))
        Dim t = Tokenize(sql)
        Dim i = NextSig(t, -1)
        If i < 0 OrElse Not t(i).Is("if") Then Return Nothing
        Dim branches As New List(Of KeyValuePair(Of String, String))
        Dim cond As String = Nothing
        Dim start = i + 1
        Dim depth = 0
        Dim inCondition = True
        For j = i + 1 To t.Count
            Dim x = If(j < t.Count, t(j), New Tok(TokKind.Word, "else"))
            If x.IsSym("(") Then depth += 1
            If x.IsSym(")") Then depth -= 1
            If depth <> 0 Then Continue For
            If inCondition AndAlso x.Is("select", "insert", "update", "delete", "exec", "execute", "set", "declare") Then
                cond = String.Concat(t.Skip(start).Take(j - start).Select(Function(y) y.Text))
                start = j
                inCondition = False
            ElseIf Not inCondition AndAlso x.Is("else") Then
                branches.Add(New KeyValuePair(Of String, String)(cond, String.Concat(t.Skip(start).Take(j - start).Select(Function(y) y.Text)).Trim().TrimEnd(";"c)))
                Dim n = NextSig(t, j)
                cond = Nothing
                start = j + 1
                If n >= 0 AndAlso t(n).Is("if") Then
                    start = n + 1
                    inCondition = True
                    j = n
                End If
            End If
        Next
        Return branches
    End Function

    ''' <summary>
    ''' A batch that declares variables and uses them (DECLARE @v ...; EXEC proc ..., @v OUTPUT; SELECT ... @v ...), as
    ''' the install tool sends to read the server's backup folder: its statements, split at the semicolons, else Nothing.
    ''' </summary>
    Public Function DeclareBatch(sql As String) As List(Of String)
        Dim t = Tokenize(sql)
        Dim i = NextSig(t, -1)
        If i < 0 OrElse Not t(i).Is("declare") Then Return Nothing
        Dim statements As New List(Of String) From {""}
        Dim depth = 0
        For Each x In t
            If x.IsSym("(") Then depth += 1
            If x.IsSym(")") Then depth -= 1
            If depth = 0 AndAlso x.IsSym(";") Then statements.Add("") Else statements(statements.Count - 1) &= x.Text
        Next
        statements.RemoveAll(Function(s) String.IsNullOrWhiteSpace(s))
        Return statements
    End Function

    Private Function Tokenize(s As String) As List(Of Tok)
        Dim t As New List(Of Tok)
        Dim i = 0
        While i < s.Length
            Dim c = s(i)
            Dim j = i + 1
            If Char.IsWhiteSpace(c) Then
                While j < s.Length AndAlso Char.IsWhiteSpace(s(j)) : j += 1 : End While
                t.Add(New Tok(TokKind.Space, s.Substring(i, j - i)))
            ElseIf c = "-"c AndAlso j < s.Length AndAlso s(j) = "-"c Then
                j = s.IndexOf(vbLf, i)
                If j < 0 Then j = s.Length
                t.Add(New Tok(TokKind.Space, s.Substring(i, j - i)))
            ElseIf c = "/"c AndAlso j < s.Length AndAlso s(j) = "*"c Then
                j = s.IndexOf("*/", i + 2)
                j = If(j < 0, s.Length, j + 2)
                t.Add(New Tok(TokKind.Space, s.Substring(i, j - i)))
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso j < s.Length AndAlso s(j) = "'"c) Then
                Dim start = If(c = "'"c, i, j)
                j = Closing(s, start, "'"c)
                t.Add(New Tok(TokKind.Str, s.Substring(start, j - start)))
            ElseIf c = "["c OrElse c = """"c Then
                Dim close = If(c = "["c, "]"c, """"c)
                j = Closing(s, i, close)
                Dim name = s.Substring(i + 1, j - i - 2).Replace(close & close, close)
                t.Add(New Tok(TokKind.Ident, """" & name.ToLowerInvariant().Replace("""", """""") & """"))
            ElseIf c = "$"c AndAlso Text.RegularExpressions.Regex.IsMatch(s.Substring(i), "^\$\w*\$") Then
                ' A PostgreSQL body in dollar quotes passes untouched.
                Dim tag = Text.RegularExpressions.Regex.Match(s.Substring(i), "^\$\w*\$").Value
                j = s.IndexOf(tag, i + tag.Length)
                j = If(j < 0, s.Length, j + tag.Length)
                t.Add(New Tok(TokKind.Str, s.Substring(i, j - i)))
            ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "@"c OrElse c = "#"c Then
                While j < s.Length AndAlso (Char.IsLetterOrDigit(s(j)) OrElse "_@#$".IndexOf(s(j)) >= 0) : j += 1 : End While
                t.Add(New Tok(TokKind.Word, s.Substring(i, j - i)))
            ElseIf Char.IsDigit(c) Then
                While j < s.Length AndAlso (Char.IsLetterOrDigit(s(j)) OrElse s(j) = "."c) : j += 1 : End While
                t.Add(New Tok(TokKind.Num, s.Substring(i, j - i)))
            Else
                t.Add(New Tok(TokKind.Sym, c))
            End If
            i = j
        End While
        Return t
    End Function

    ''' <summary>The index after the closing quote of a quoted run starting at start; a doubled quote stays inside.</summary>
    Private Function Closing(s As String, start As Integer, close As Char) As Integer
        Dim j = start + 1
        While j < s.Length
            If s(j) = close Then
                If j + 1 < s.Length AndAlso s(j + 1) = close Then
                    j += 2
                    Continue While
                End If
                Return j + 1
            End If
            j += 1
        End While
        Return s.Length
    End Function

    Private Function NextSig(t As List(Of Tok), i As Integer) As Integer
        For j = i + 1 To t.Count - 1
            If t(j).Kind <> TokKind.Space Then Return j
        Next
        Return -1
    End Function

    Private Function PrevSig(t As List(Of Tok), i As Integer) As Integer
        For j = i - 1 To 0 Step -1
            If t(j).Kind <> TokKind.Space Then Return j
        Next
        Return -1
    End Function

    ''' <summary>The index of the parenthesis that closes the one at open.</summary>
    Private Function MatchParen(t As List(Of Tok), open As Integer) As Integer
        Dim depth = 0
        For j = open To t.Count - 1
            If t(j).IsSym("(") Then depth += 1
            If t(j).IsSym(")") Then
                depth -= 1
                If depth = 0 Then Return j
            End If
        Next
        Return t.Count - 1
    End Function

    ''' <summary>Blanks the parenthesised group that starts at open (a function's or a type's arguments).</summary>
    Private Sub RemoveParens(t As List(Of Tok), open As Integer)
        If open < 0 OrElse Not t(open).IsSym("(") Then Return
        For j = open To MatchParen(t, open)
            t(j).Text = ""
        Next
    End Sub

    ''' <summary>The end of the statement that holds i: the closing parenthesis or semicolon of its level, else the end.</summary>
    Private Function StatementEnd(t As List(Of Tok), i As Integer) As Integer
        Dim depth = 0
        For j = i To t.Count - 1
            If t(j).IsSym("(") Then depth += 1
            If t(j).IsSym(")") Then
                If depth = 0 Then Return j
                depth -= 1
            End If
            If t(j).IsSym(";") AndAlso depth = 0 Then Return j
        Next
        Return t.Count
    End Function

    ''' <summary>T-SQL lets statements follow each other without a semicolon; PostgreSQL wants one.</summary>
    Private Sub SplitStatements(t As List(Of Tok))
        Dim depth = 0
        Dim first As String = Nothing
        Dim sawValues = False
        Dim prev As Tok = Nothing
        Dim i = 0
        While i < t.Count
            Dim x = t(i)
            If x.Kind <> TokKind.Space Then
                If x.IsSym("(") Then depth += 1
                If x.IsSym(")") Then depth -= 1
                If x.IsSym(";") Then first = Nothing
                If depth = 0 AndAlso x.Kind = TokKind.Word Then
                    Dim w = x.Text.ToLowerInvariant()
                    If first Is Nothing Then
                        first = w
                        sawValues = False
                    ElseIf w = "values" Then
                        sawValues = True
                    ElseIf {"select", "insert", "update", "delete", "exec", "execute"}.Contains(w) AndAlso
                           {"select", "insert", "update", "delete", "exec", "execute"}.Contains(first) Then
                        Dim split = If(w = "select",
                            (first = "select" AndAlso Not prev.Is("union", "all", "except", "intersect")) OrElse
                            (first = "insert" AndAlso sawValues) OrElse {"update", "delete", "exec", "execute"}.Contains(first),
                            True)
                        If split Then
                            t.Insert(i, New Tok(TokKind.Sym, ";"))
                            i += 1
                            first = w
                            sawValues = False
                        End If
                    End If
                End If
                prev = x
            End If
            i += 1
        End While
    End Sub

    ''' <summary>
    ''' SELECT ... FROM ... [ORDER BY ...] FOR XML PATH('row'), ROOT('root'), TYPE: the rows as one XML value, an element
    ''' row each, whose columns named [@x] are its attributes, other named columns its child elements and unnamed ones
    ''' its content; PostgreSQL's xmlagg joins the rows in the order asked for, under the root element if one is named.
    ''' </summary>
    Private Sub ForXml(t As List(Of Tok))
        Dim depth = 0, s = -1, from = -1, order = -1, f = -1
        For j = 0 To t.Count - 1
            If t(j).IsSym("(") Then depth += 1
            If t(j).IsSym(")") Then depth -= 1
            If depth <> 0 Then Continue For
            If t(j).IsSym(";") Then s = -1 : from = -1 : order = -1
            If t(j).Is("select") AndAlso s < 0 Then s = j
            If t(j).Is("from") AndAlso from < 0 Then from = j
            If t(j).Is("order") AndAlso order < 0 Then order = j
            If t(j).Is("for") AndAlso NextSig(t, j) > 0 AndAlso t(NextSig(t, j)).Is("xml") Then f = j : Exit For
        Next
        If f < 0 OrElse s < 0 OrElse from < 0 Then Return
        Dim e = StatementEnd(t, f)
        Dim rowName = "row", rootName As String = Nothing
        For j = f To e - 1
            If t(j).Is("path", "root") Then
                Dim a = NextSig(t, j)
                Dim name = If(a > 0 AndAlso t(a).IsSym("("), t(NextSig(t, a)).Text.Trim("'"c).Replace("''", "'"), If(t(j).Is("path"), "row", "root"))
                If t(j).Is("path") Then rowName = name Else rootName = name
            End If
        Next
        ' The columns, split at the commas of the top level.
        Dim items As New List(Of List(Of Tok)) From {New List(Of Tok)}
        depth = 0
        For j = s + 1 To from - 1
            If t(j).IsSym("(") Then depth += 1
            If t(j).IsSym(")") Then depth -= 1
            If depth = 0 AndAlso t(j).IsSym(",") Then items.Add(New List(Of Tok)) Else items.Last().Add(t(j))
        Next
        ' The new text goes in as string tokens, which the rest of the rewrite leaves as they are; the columns' own
        ' tokens are rewritten as elsewhere.
        Dim raw = Function(x As String) New Tok(TokKind.Str, x)
        Dim quoted = Function(x As String) """" & x.Replace("""", """""") & """"
        Dim attrs As New List(Of Tok), content As New List(Of Tok)
        For Each item In items
            Dim sig = item.Where(Function(x) x.Kind <> TokKind.Space).ToList()
            Dim named = sig.Count > 2 AndAlso sig(sig.Count - 2).Is("as")
            Dim name = If(named, sig.Last().Text.Trim(""""c), Nothing)
            Dim expr = If(named, item.Take(item.IndexOf(sig(sig.Count - 2))).ToList(), item)
            If named AndAlso name.StartsWith("@") Then
                attrs.Add(raw(If(attrs.Count = 0, "", ", ")))
                attrs.AddRange(expr)
                attrs.Add(raw(" AS " & quoted(name.Substring(1))))
            Else
                content.Add(raw(", " & If(named, "xmlelement(name " & quoted(name) & ", ", "")))
                content.AddRange(expr)
                If named Then content.Add(raw(")"))
            End If
        Next
        Dim result As New List(Of Tok) From {t(s), raw(" " & If(rootName Is Nothing, "", "xmlelement(name " & quoted(rootName) & ", ") & "xmlagg(xmlelement(name " & quoted(rowName))}
        If attrs.Count > 0 Then
            result.Add(raw(", xmlattributes("))
            result.AddRange(attrs)
            result.Add(raw(")"))
        End If
        result.AddRange(content)
        result.Add(raw(") "))
        If order >= 0 Then result.AddRange(t.Skip(order).Take(f - order))
        result.Add(raw(If(rootName Is Nothing, ") ", ")) ")))
        result.AddRange(t.Skip(from).Take(If(order >= 0, order, f) - from))
        t.RemoveRange(s, e - s)
        t.InsertRange(s, result)
    End Sub

    ''' <summary>SELECT TOP (n) ... becomes SELECT ... LIMIT n.</summary>
    Private Sub Top(t As List(Of Tok), i As Integer)
        Dim p = PrevSig(t, i)
        If p < 0 OrElse Not t(p).Is("select", "distinct", "all") Then Return
        Dim a = NextSig(t, i)
        If a < 0 Then Return
        Dim last = If(t(a).IsSym("("), MatchParen(t, a), a)
        Dim arg = String.Concat(t.Skip(a).Take(last - a + 1).Select(Function(x) x.Text))
        For j = i To last
            t(j).Text = ""
        Next
        Dim pc = NextSig(t, last)
        If pc >= 0 AndAlso t(pc).Is("percent") Then
            t(pc).Text = "" ' TOP 100 PERCENT: all rows
            Return
        End If
        t.Insert(StatementEnd(t, last + 1), New Tok(TokKind.Word, " LIMIT " & arg & " "))
    End Sub

    ''' <summary>
    ''' ALTER TABLE t ALTER COLUMN c type becomes ALTER COLUMN c TYPE type USING CAST(c AS type). SQL Server lets a column
    ''' under a view be altered or dropped (the view keeps its old shape until it is made again), PostgreSQL refuses: the
    ''' views over the table go first (tds_drop_views, Compat.sql).
    ''' </summary>
    Private Sub AlterColumn(t As List(Of Tok), i As Integer)
        Dim n = NextSig(t, i)
        If n < 0 OrElse Not t(n).Is("table") Then Return
        Dim j = NextSig(t, n)
        Dim name = ""
        While j >= 0 AndAlso (t(j).Kind = TokKind.Ident OrElse t(j).IsSym(".") OrElse (t(j).Kind = TokKind.Word AndAlso Not t(j).Is("alter", "drop", "add")))
            name &= t(j).Text
            j = NextSig(t, j)
        End While
        If j < 0 OrElse Not t(j).Is("alter", "drop") Then Return
        Dim c = NextSig(t, j)
        If c < 0 OrElse Not t(c).Is("column") Then Return
        t(i).Text = "SELECT tds_drop_views('" & name.Replace("'", "''") & "'); " & t(i).Text
        If t(j).Is("drop") Then Return
        Dim col = NextSig(t, c)
        If col < 0 Then Return
        Dim e = StatementEnd(t, col)
        Dim type = t.Skip(col + 1).Take(e - col - 1).Select(Function(x) New Tok(x.Kind, x.Text)).ToList()
        Dim cast As New List(Of Tok) From {New Tok(TokKind.Space, " "), New Tok(TokKind.Word, "USING"), New Tok(TokKind.Space, " "),
            New Tok(TokKind.Word, "CAST"), New Tok(TokKind.Sym, "("), New Tok(t(col).Kind, t(col).Text), New Tok(TokKind.Space, " "),
            New Tok(TokKind.Word, "AS")}
        cast.AddRange(type)
        cast.Add(New Tok(TokKind.Sym, ")"))
        t.InsertRange(e, cast)
        t.InsertRange(col + 1, {New Tok(TokKind.Space, " "), New Tok(TokKind.Word, "TYPE")})
    End Sub

    ''' <summary>EXEC proc @a = x, ... becomes SELECT * FROM proc(a => x, ...); EXEC sp_rename becomes ALTER TABLE.</summary>
    Private Sub Exec(t As List(Of Tok), i As Integer)
        Dim n = NextSig(t, i)
        If n < 0 OrElse t(n).IsSym("(") OrElse (t(n).Text.StartsWith("@") AndAlso Not t(n).Text.StartsWith("@@")) Then Return
        Dim e = StatementEnd(t, n)
        Dim j = n
        Dim name = ""
        While j < e AndAlso (t(j).Kind = TokKind.Ident OrElse t(j).Kind = TokKind.Word OrElse t(j).IsSym("."))
            name &= t(j).Text
            j += 1
        End While
        ' The arguments, split at the commas of the top level.
        Dim args As New List(Of List(Of Tok)) From {New List(Of Tok)}
        Dim depth = 0
        For k = j To e - 1
            If t(k).IsSym("(") Then depth += 1
            If t(k).IsSym(")") Then depth -= 1
            If depth = 0 AndAlso t(k).IsSym(",") Then
                args.Add(New List(Of Tok))
            ElseIf t(k).Kind <> TokKind.Space OrElse args.Last().Count > 0 Then
                args.Last().Add(t(k))
            End If
        Next
        args.RemoveAll(Function(a) a.All(Function(x) x.Kind = TokKind.Space))
        ' An OUTPUT argument is none of the function's: the session gives the function's result to its variable.
        args.RemoveAll(Function(a) a.Any(Function(x) x.Is("output", "out")))
        Dim sql As String
        If name.Trim(""""c).ToLowerInvariant() = "sp_rename" Then
            Dim lit = args.Select(Function(a) a.First().Text.Trim("'"c).Replace("''", "'")).ToList()
            Dim old = Tokenize(lit(0)).Where(Function(x) x.Kind = TokKind.Ident OrElse x.Kind = TokKind.Word).Select(Function(x) If(x.Kind = TokKind.Word, """" & x.Text.ToLowerInvariant() & """", x.Text)).
                Where(Function(x) x <> """dbo""").ToList()
            Dim newName = """" & lit(1).ToLowerInvariant().Replace("""", """""") & """"
            If lit.Count > 2 AndAlso lit(2).ToUpperInvariant() = "COLUMN" Then
                sql = String.Format("ALTER TABLE {0} RENAME COLUMN {1} TO {2}", String.Join(".", old.Take(old.Count - 1)), old.Last(), newName)
            Else
                sql = String.Format("ALTER TABLE {0} RENAME TO {1}", String.Join(".", old), newName)
            End If
        Else
            Dim parts = args.Select(Function(a)
                                        Dim s = String.Concat(a.Select(Function(x) x.Text)).Trim()
                                        Dim m = Text.RegularExpressions.Regex.Match(s, "^@(\w+)\s*=\s*(.*)$", Text.RegularExpressions.RegexOptions.Singleline)
                                        Return If(m.Success, """" & m.Groups(1).Value.ToLowerInvariant() & """ => " & m.Groups(2).Value, s)
                                    End Function)
            sql = "SELECT * FROM " & name & "(" & String.Join(", ", parts) & ")"
        End If
        For k = i To e - 1
            t(k).Text = ""
        Next
        t(i).Text = sql
    End Sub

    ''' <summary>T-SQL types in DDL and casts get PostgreSQL's.</summary>
    Private Sub DataType(t As List(Of Tok), i As Integer, lw As String)
        If lw = "clustered" OrElse lw = "nonclustered" Then
            t(i).Text = ""
            Return
        End If
        Dim p = PrevSig(t, i)
        Dim n = NextSig(t, i)
        If n >= 0 AndAlso t(n).IsSym(".") Then Return
        If lw = "identity" Then
            t(i).Text = "GENERATED BY DEFAULT AS IDENTITY"
            If n >= 0 AndAlso t(n).IsSym("(") Then RemoveParens(t, n)
            Return
        End If
        If p < 0 OrElse Not (t(p).Kind = TokKind.Ident OrElse t(p).Is("as") OrElse (t(p).Kind = TokKind.Word AndAlso Not Keywords.Contains(t(p).Text.ToLowerInvariant()))) Then Return
        Dim paren = n >= 0 AndAlso t(n).IsSym("(")
        Select Case lw
            Case "nvarchar", "varchar", "nchar", "char"
                If paren AndAlso t(NextSig(t, n)).Is("max") Then
                    t(i).Text = "text"
                    RemoveParens(t, n)
                ElseIf lw.StartsWith("n") Then
                    t(i).Text = lw.Substring(1)
                End If
            Case "ntext"
                t(i).Text = "text"
            Case "varbinary", "binary", "image"
                t(i).Text = "bytea"
                If paren Then RemoveParens(t, n)
            Case "datetime", "smalldatetime"
                t(i).Text = "timestamp(3)"
            Case "datetime2"
                t(i).Text = "timestamp"
                If paren Then RemoveParens(t, n)
            Case "bit"
                t(i).Text = "boolean"
            Case "uniqueidentifier"
                t(i).Text = "uuid"
            Case "tinyint"
                t(i).Text = "smallint"
            Case "money"
                t(i).Text = "numeric(19,4)"
            Case "sysname"
                t(i).Text = "varchar(128)"
        End Select
    End Sub

End Module
