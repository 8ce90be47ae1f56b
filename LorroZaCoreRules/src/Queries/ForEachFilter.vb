' Translates a parsed where-clause term tree into a SQL Server predicate string. ToSQL looks up
' each term's Keyword in the Functions table filled by the constructor and calls the matching
' handler. Handlers with operands pass each child in SubTerms back through ToSQL, so recursion
' follows the shape of the tree. Column terms reach the abstract ToColumn, which the subclass
' implements and which may hand off to the typed ToColumn overloads here. Those overloads read and
' reassign the inherited JoinID and JoinColumn and register LEFT JOINs in Joins. Literal values
' are written inline as SQL text, with strings quoted and single quotes doubled.
Imports System
Imports System.Collections.Generic
Imports System.Globalization

Namespace Queries

    ''' <summary>
    ''' The subclass supplies column resolution, and this base turns every other keyword into a SQL
    ''' fragment.
    ''' </summary>
    Friend MustInherit Class ForEachFilter
        Inherits ForEachBase

        ''' <summary>
        ''' Maps a keyword to its SQL renderer. The default string comparer is case-sensitive, so a
        ''' keyword must match its key exactly or ToSQL raises a not-supported rule error.
        ''' </summary>
        Protected ReadOnly Functions As New Dictionary(Of String, Func(Of Term, String))

        ''' <summary>
        ''' The subclass resolves a column reference to SQL here. It is reached from the "column"
        ''' keyword through the private Term overload further down.
        ''' </summary>
        Protected MustOverride Overloads Function ToColumn(ByVal target As ColumnTerm) As String
        ' Assumes JoinColumn set and Join handled.
        ' Must call LoadExtensionColumn only once USING subclassed method.
        Protected Sub New(ByVal query As ForEachQuery)
            MyBase.New(query)

            ' and/or accept any number of children; not wraps only the first.
            Functions.Add("and", AddressOf ToAND)
            Functions.Add("or", AddressOf ToOR)
            Functions.Add("not", AddressOf ToNOT)

            ' eq and neq become IN / NOT IN lists when more than two operands are given; the
            ' ordering operators only read the first two operands.
            Functions.Add("eq", AddressOf ToEQ)
            Functions.Add("neq", AddressOf ToNEQ)
            Functions.Add("ge", AddressOf ToGE)
            Functions.Add("gt", AddressOf ToGT)
            Functions.Add("le", AddressOf ToLE)
            Functions.Add("lt", AddressOf ToLT)

            ' has-value is an alias of not-null and renders through the same handler.
            Functions.Add("is-null", AddressOf ToIsNull)
            Functions.Add("not-null", AddressOf ToNotNull)
            Functions.Add("has-value", AddressOf ToNotNull)

            ' true and false share ToBool, which reads the term's boolean value rather than the
            ' keyword text. decimal, int and long all use the same numeric formatting.
            Functions.Add("false", AddressOf ToBool)
            Functions.Add("true", AddressOf ToBool)
            Functions.Add("date", AddressOf ToDate)
            Functions.Add("decimal", AddressOf ToValue)
            Functions.Add("int", AddressOf ToValue)
            Functions.Add("long", AddressOf ToValue)
            Functions.Add("string", AddressOf ToString)
            Functions.Add("var", AddressOf ToVariable)

            ' These are evaluated from the application's clock when the SQL is built, not by the
            ' database at run time.
            Functions.Add("now", AddressOf ToNow)
            Functions.Add("today", AddressOf ToToday)

            ' Each of these wraps its first operand (or first two, for diff-days) in a T-SQL date
            ' function.
            Functions.Add("month", AddressOf ToMonth)
            Functions.Add("quarter", AddressOf ToQuarter)
            Functions.Add("year", AddressOf ToYear)
            Functions.Add("diff-days", AddressOf ToDiffDays)

            ' These build LIKE patterns from the second operand.
            Functions.Add("contains", AddressOf ToContains)
            Functions.Add("ends-with", AddressOf ToEndsWith)
            Functions.Add("starts-with", AddressOf ToStartsWith)

            ' AddressOf binds the private Term overload, the only ToColumn that fits Func(Of Term,
            ' String); that overload casts and calls the subclass override.
            Functions.Add("column", AddressOf ToColumn)
        End Sub

        ''' <summary>
        ''' Tests one item's bit in a multi-select value: the byte at BinIndex of JoinColumn is
        ''' ANDed with ByteMask. For example, BinIndex 3 and ByteMask 4 give (SUBSTRING(col, 3, 1)
        ''' &amp; 4 &lt;&gt; 0). An item id is required because there is no single value to compare.
        ''' </summary>
        Protected Overloads Function ToColumn(ByVal target As ColumnTerm, ByVal msl As Extensions.MultiSelectListColumn) As String
            If String.IsNullOrWhiteSpace(target.ItemID) Then
                Throw New RuleException(target.Node, My.Resources.Resources.QUERY_ITEM_REQUIRED)
            End If

            Dim li = LoadListItem(target, msl)

            Return String.Format("(SUBSTRING({0}, {1}, 1) & {2} <> 0)", _
                JoinColumn, _
                li.BinIndex, _
                li.ByteMask)
        End Function

        ''' <summary>
        ''' With an item id, compares the stored list item id directly. Without one, joins the list
        ''' item table and returns the field named by GetID.
        ''' </summary>
        Protected Overloads Function ToColumn(ByVal target As ColumnTerm, ByVal ssl As Extensions.SingleSelectListColumn) As String
            If Not String.IsNullOrWhiteSpace(target.ItemID) Then
                Dim li = LoadListItem(target, ssl)

                Return String.Format("({0} = {1})", JoinColumn, li.Id)
            End If

            ' Runs before JoinID changes, so a missing GetID fails with no join registered.
            CheckGetID(target.Node, target.GetID)

            ' Extends the alias chain so each path gets a distinct alias, e.g. JoinID lex5 and
            ' list id 12 give lex5ssl12.
            JoinID = String.Format("{0}ssl{1}", JoinID, ssl.Id)

            'Cache this table
            Joins.Add(JoinID, "LEFT JOIN [dbo].[Selection_List_Item] AS {0} ON {0}.[ListItemID] = {1}", JoinID, JoinColumn)

            'Return "value" from the row item
            Select Case target.GetID.ToLower
                ' id returns the CustomID column, not the numeric ListItemID used in the join.
                Case "id"
                    Return String.Format("{0}.[CustomID]", JoinID)
                Case "label"
                    Return String.Format("{0}.[Label]", JoinID)
                Case "value"
                    ' JoinColumn is reassigned here, so later users of that shared state see the
                    ' Value column instead of the join key.
                    JoinColumn = String.Format("{0}.[Value]", JoinID)

                    ' Value is cast to the list's declared type so that comparisons are numeric or
                    ' date-based; other types are returned as stored.
                    Select Case ssl.SelectionList.DataType
                        Case Extensions.SelectionListDataType.Date
                            Return String.Format("CAST({0} AS DATETIME)", JoinColumn)
                        Case Extensions.SelectionListDataType.Decimal
                            ' Precision and scale come from the list definition, e.g. DataSize 10
                            ' and DataScale 2 give DECIMAL(10,2).
                            Return String.Format("CAST({0} AS DECIMAL({1},{2}))", JoinColumn, ssl.SelectionList.DataSize, ssl.SelectionList.DataScale)
                        Case Extensions.SelectionListDataType.Int32
                            Return String.Format("CAST({0} AS INT)", JoinColumn)
                        Case Extensions.SelectionListDataType.Int64
                            Return String.Format("CAST({0} AS BIGINT)", JoinColumn)
                        Case Else
                            Return JoinColumn
                    End Select

                ' Unknown field names raise a rule error that carries the node, so the problem can
                ' be located in the rule.
                Case Else
                    Throw New RuleException(target.Node, My.Resources.Resources.QUERY_GET_INVALID, target.GetID)
            End Select
        End Function

        ''' <summary>
        ''' Joins the Entity table on the referenced id and returns the named field.
        ''' </summary>
        Protected Overloads Function ToColumn(ByVal target As ColumnTerm, ByVal ref As Extensions.EntityColumn) As String
            CheckGetID(target.Node, target.GetID)

            JoinID = String.Format("{0}ent{1}", JoinID, ref.Id)

            'Cache this table
            Joins.Add(JoinID, "LEFT JOIN [dbo].[Entity] AS {0} ON {0}.[EntityID] = {1}", JoinID, JoinColumn)

            'Return "value" from the row item
            Select Case target.GetID.ToLower
                Case "name"
                    Return String.Format("{0}.[Name]", JoinID)
                Case "description"
                    Return String.Format("{0}.[Description]", JoinID)
                Case "created-date"
                    Return String.Format("{0}.[RowCreatedDate]", JoinID)
                ' type and type-name read from the alias returned by JoinEntityType rather than
                ' from JoinID.
                Case "type"
                    Return String.Format("{0}.[CustomID]", JoinEntityType())
                Case "type-name"
                    Return String.Format("{0}.[Name]", JoinEntityType())
                Case Else
                    Throw New RuleException(target.Node, My.Resources.Resources.QUERY_GET_INVALID, target.GetID)
            End Select
        End Function

        ''' <summary>
        ''' Joins the Identity table on the referenced id and returns the named profile field.
        ''' </summary>
        Protected Overloads Function ToColumn(ByVal target As ColumnTerm, ByVal ref As Extensions.UserColumn) As String
            CheckGetID(target.Node, target.GetID)

            JoinID = String.Format("{0}usr{1}", JoinID, ref.Id)

            'Cache this table
            Joins.Add(JoinID, "LEFT JOIN [dbo].[Identity] AS {0} ON {0}.[IdentityID] = {1}", JoinID, JoinColumn)

            'Return "value" from the row item
            Select Case target.GetID.ToLower
                Case "name"
                    ' Falls back to the account Name when FullName is null.
                    Return String.Format("ISNULL({0}.[FullName], {1}.[Name])", JoinID, JoinID)
                Case "email"
                    Return String.Format("{0}.[Email]", JoinID)
                Case "department"
                    Return String.Format("{0}.[Department]", JoinID)
                Case "title"
                    Return String.Format("{0}.[Title]", JoinID)
                Case Else
                    Throw New RuleException(target.Node, My.Resources.Resources.QUERY_GET_INVALID, target.GetID)
            End Select
        End Function

        Protected Sub CheckGetID(ByVal node As TreeNode, ByVal getID As String)
            If String.IsNullOrWhiteSpace(getID) Then
                Throw New RuleException(node, My.Resources.Resources.QUERY_GET_REQUIRED)
            End If
        End Sub

        ''' <summary>
        ''' This is the central dispatcher, and every handler with operands calls back into it. An
        ''' unknown keyword anywhere in the tree therefore aborts the whole translation with a rule
        ''' error naming that keyword.
        ''' </summary>
        Friend Function ToSQL(ByVal target As Term) As String
            Dim d As Func(Of Term, String) = Nothing
            If Functions.TryGetValue(target.Keyword, d) Then
                Return d(target)
            End If

            'function not supported
            Throw New RuleException(target.Node, My.Resources.Resources.QUERY_WHERE_NOT_SUPPORTED, target.Keyword)
        End Function

        Private Function ToAND(ByVal target As Term) As String
            Return Multiary(target, "AND")
        End Function

        Private Function ToOR(ByVal target As Term) As String
            Return Multiary(target, "OR")
        End Function

        ''' <summary>
        ''' The Boolean overload with False gives prefix form, e.g. (NOT x).
        ''' </summary>
        Private Function ToNOT(ByVal target As Term) As String
            Return Unary(target, "NOT", False)
        End Function

        ''' <summary>
        ''' For example, eq with a, b renders (a = b), and eq with a, b, c renders (a IN (b, c)).
        ''' </summary>
        Private Function ToEQ(ByVal target As Term) As String
            Return Binary(target, "=", "IN")
        End Function

        Private Function ToNEQ(ByVal target As Term) As String
            Return Binary(target, "<>", "NOT IN")
        End Function

        ''' <summary>
        ''' Only the first two operands are read.
        ''' </summary>
        Private Function ToGE(ByVal target As Term) As String
            Return Binary(target, ">=")
        End Function

        Private Function ToGT(ByVal target As Term) As String
            Return Binary(target, ">")
        End Function

        Private Function ToLE(ByVal target As Term) As String
            Return Binary(target, "<=")
        End Function

        Private Function ToLT(ByVal target As Term) As String
            Return Binary(target, "<")
        End Function

        ''' <summary>
        ''' With several operands, each one is tested and the tests are joined by OR, so is-null
        ''' holds if any operand is null. not-null joins its tests with AND, so every operand must
        ''' be non-null.
        ''' </summary>
        Private Function ToIsNull(ByVal target As Term) As String
            Return Unary(target, "IS NULL", "OR")
        End Function

        Private Function ToNotNull(ByVal target As Term) As String
            Return Unary(target, "IS NOT NULL", "AND")
        End Function

        ''' <summary>
        ''' Renders a constant predicate, (1 = 1) or (0 = 1), so a boolean literal can stand as a
        ''' whole condition.
        ''' </summary>
        Private Function ToBool(ByVal target As Term) As String
            Return String.Format("({0} = 1)", If(target.GetBoolean(Context).Value, 1, 0))
        End Function

        Private Function ToDate(ByVal target As Term) As String
            Return ToDate(target.GetDate(Context).Value)
        End Function

        ''' <summary>
        ''' Emits a quoted literal, e.g. it's becomes 'it''s'.
        ''' </summary>
        Private Function ToString(ByVal target As Term) As String
            Return Quote(target.GetString(Context))
        End Function

        ''' <summary>
        ''' The value is taken as text and normalised by ToNumber.
        ''' </summary>
        Private Function ToValue(ByVal target As Term) As String
            Return ToNumber(target.GetString(Context))
        End Function

        ''' <summary>
        ''' A missing value becomes NULL. Otherwise the variable's runtime data type picks the
        ''' renderer, and every type other than boolean, date and string is treated as a number.
        ''' </summary>
        Private Function ToVariable(ByVal target As Term) As String
            If Not target.HasValue(Context) Then
                Return "NULL"
            End If

            Select Case target.GetDataType(Context)
                Case DataType.Boolean
                    Return ToBool(target)
                Case DataType.Date
                    Return ToDate(target)
                Case DataType.String
                    Return ToString(target)
                Case Else
                    Return ToNumber(target.GetString(Context))
            End Select
        End Function

        ''' <summary>
        ''' Uses local server time, with milliseconds.
        ''' </summary>
        Private Function ToNow(ByVal target As Term) As String
            Return ToDate(Date.Now)
        End Function

        ''' <summary>
        ''' Uses local midnight of the current day.
        ''' </summary>
        Private Function ToToday(ByVal target As Term) As String
            Return ToDate(Date.Today)
        End Function

        ''' <summary>
        ''' Only the first operand is read; it may be a column or any nested expression.
        ''' </summary>
        Private Function ToMonth(ByVal target As Term) As String
            Return String.Format("DATEPART(month, {0})", ToSQL(target.Node.SubTerms(0)))
        End Function

        Private Function ToQuarter(ByVal target As Term) As String
            Return String.Format("DATEPART(quarter, {0})", ToSQL(target.Node.SubTerms(0)))
        End Function

        Private Function ToYear(ByVal target As Term) As String
            Return String.Format("DATEPART(year, {0})", ToSQL(target.Node.SubTerms(0)))
        End Function

        ''' <summary>
        ''' DATEDIFF counts day boundaries from a to b, so the result is positive when b is later.
        ''' </summary>
        Private Function ToDiffDays(ByVal target As Term) As String
            Dim a = target.Node.SubTerms(0)
            Dim b = target.Node.SubTerms(1)

            Return String.Format("DATEDIFF(day, {0}, {1})", ToSQL(a), ToSQL(b))
        End Function

        ''' <summary>
        ''' Both operands are translated first. The second becomes the pattern: it is passed through
        ''' [dbo].[EscapeLike], wrapped in % wildcards, and ~ is declared as the LIKE escape
        ''' character.
        ''' </summary>
        Private Function ToContains(ByVal target As Term) As String
            Dim a = ToSQL(target.Node.SubTerms(0))
            Dim b = ToSQL(target.Node.SubTerms(1))

            Return String.Format("({0} LIKE CONCAT('%', [dbo].[EscapeLike]({1}), '%') ESCAPE '~')", a, b)
        End Function

        ''' <summary>
        ''' Same as contains, but with the wildcard only in front, so the match is anchored at the
        ''' end.
        ''' </summary>
        Private Function ToEndsWith(ByVal target As Term) As String
            Dim a = ToSQL(target.Node.SubTerms(0))
            Dim b = ToSQL(target.Node.SubTerms(1))

            Return String.Format("({0} LIKE CONCAT('%', [dbo].[EscapeLike]({1})) ESCAPE '~')", a, b)
        End Function

        ''' <summary>
        ''' Same as contains, but with the wildcard only behind, so the match is anchored at the
        ''' start.
        ''' </summary>
        Private Function ToStartsWith(ByVal target As Term) As String
            Dim a = ToSQL(target.Node.SubTerms(0))
            Dim b = ToSQL(target.Node.SubTerms(1))

            Return String.Format("({0} LIKE CONCAT([dbo].[EscapeLike]({1}), '%') ESCAPE '~')", a, b)
        End Function

        ''' <summary>
        ''' Bridges the Term-typed dictionary signature to the ColumnTerm override; the DirectCast
        ''' throws if the term is not a ColumnTerm.
        ''' </summary>
        Private Overloads Function ToColumn(ByVal target As Term) As String
            Return ToColumn(DirectCast(target, ColumnTerm))
        End Function

        ''' <summary>
        ''' Postfix True gives (x op) and False gives (op x); only the first operand is used.
        ''' </summary>
        Private Function Unary(ByVal target As Term, ByVal op As String, ByVal postfix As Boolean) As String
            Dim one As Term

            one = target.Node.SubTerms(0)

            If postfix = True Then
                Return String.Format("({0} {1})", ToSQL(one), op)
            End If

            Return String.Format("({0} {1})", op, ToSQL(one))
        End Function

        ''' <summary>
        ''' One operand falls back to postfix form. With more, each operand is tested and the tests
        ''' are joined by listOp on new lines, e.g. is-null on a, b gives ((a IS NULL) then a new
        ''' line and OR (b IS NULL)).
        ''' </summary>
        Private Function Unary(ByVal target As Term, ByVal op As String, ByVal listOp As String) As String
            If target.Node.SubTerms.Count = 1 Then
                Return Unary(target, op, True)
            End If

            Dim buf As New System.Text.StringBuilder("(")

            Dim firstPass = True

            For Each child In target.Node.SubTerms
                If firstPass = True Then
                    firstPass = False
                Else
                    buf.AppendLine()
                    buf.Append(listOp).Append(" ")
                End If

                buf.Append(String.Format("({0} {1})", ToSQL(child), op))
            Next

            buf.Append(")")

            Return buf.ToString
        End Function

        ''' <summary>
        ''' Both sides are translated recursively and the result is wrapped in parentheses so that
        ''' it nests safely inside AND/OR groups.
        ''' </summary>
        Private Function Binary(ByVal target As Term, ByVal op As String) As String
            Dim one As Term

            one = target.Node.SubTerms(0)

            Dim two As Term

            two = target.Node.SubTerms(1)

            Return String.Format("({0} {1} {2})", ToSQL(one), op, ToSQL(two))
        End Function

        ''' <summary>
        ''' Exactly two operands use the plain operator. Any other count compares the first operand
        ''' against a list of the rest, e.g. a, b, c gives (a IN (b, c)).
        ''' </summary>
        Private Function Binary(ByVal target As Term, ByVal op As String, ByVal listOp As String) As String
            If target.Node.SubTerms.Count = 2 Then
                Return Binary(target, op)
            End If

            Dim buf As New System.Text.StringBuilder

            Dim one As Term
            one = target.Node.SubTerms(0)

            buf.Append(String.Format("({0} {1} (", ToSQL(one), listOp))

            Dim firstPass = True

            For Each two In target.Node.SubTerms.Skip(1)
                If firstPass = True Then
                    firstPass = False
                Else
                    buf.Append(", ")
                End If

                buf.Append(ToSQL(two))
            Next

            buf.Append("))")

            Return buf.ToString
        End Function

        ''' <summary>
        ''' A single child is returned unwrapped. Otherwise the children are grouped in parentheses
        ''' and separated by the operator on new lines, e.g. (a, then a new line and AND b).
        ''' </summary>
        Private Function Multiary(ByVal target As Term, ByVal op As String) As String
            If target.Node.SubTerms.Count = 1 Then
                Return ToSQL(target.Node.SubTerms(0))
            End If

            ' The trailing space is added once, so the loop can append the operator as it is.
            op = String.Format("{0} ", op)

            Dim buf As New System.Text.StringBuilder("(")

            Dim firstPass = True

            For Each child In target.Node.SubTerms
                If firstPass = True Then
                    firstPass = False
                Else
                    buf.AppendLine()
                    buf.Append(op)
                End If

                buf.Append(ToSQL(child))
            Next

            buf.Append(")")

            Return buf.ToString
        End Function

        ''' <summary>
        ''' Doubling single quotes keeps the text inside one SQL string literal.
        ''' </summary>
        Private Function Quote(ByVal str As String) As String
            Return "'"c + EscapeQuotes(str) + "'"c
        End Function

        Private Function EscapeQuotes(ByVal str As String) As String
            Return str.Replace("'", "''")
        End Function

        ''' <summary>
        ''' Nothing becomes NULL. Text that parses as a decimal in the invariant culture is
        ''' re-emitted in canonical form, e.g. "1e3" becomes 1000. Anything else is emitted as a
        ''' quoted string.
        ''' </summary>
        Private Function ToNumber(ByVal str As String) As String
            If str Is Nothing Then
                Return "NULL"
            End If

            Dim value As Decimal
            If Decimal.TryParse(str, NumberStyles.Float, CultureInfo.InvariantCulture, value) Then
                Return value.ToString(CultureInfo.InvariantCulture)
            End If

            Return Quote(str)
        End Function

        ''' <summary>
        ''' Uses an ISO 8601 pattern in the invariant culture, with milliseconds, so SQL Server
        ''' reads it the same way under any language setting.
        ''' </summary>
        Private Function ToDate(ByVal val As Date) As String
            Return String.Format("CAST({0} AS DATETIME)", Quote(val.ToString("yyyy-MM-dd'T'HH:mm:ss.fff", CultureInfo.InvariantCulture)))
        End Function
    End Class

End Namespace
