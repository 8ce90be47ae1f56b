' Provides rule terms that read, test, count, list and write values inside JSON documents reached
' through the evaluation context, using Newtonsoft.Json LINQ tokens. Each term builds a JTokenRef
' from its node at construction. At evaluation, a term asks that reference either for a single
' token (SelectToken) or for a root and a JSONPath string, which it queries itself. JsonContains,
' JsonList and JsonCount share one selection rule: a query that yields exactly one array is
' replaced by that array's elements. The typed readers map a missing or JSON null token to Nothing
' and wrap conversion failures in RuleException, and their AssignTo overrides write into the
' selected token in place.
Imports Sydatra.Rules.Internals
Imports Newtonsoft.Json.Linq

Namespace Library

    ''' <summary>
    ''' True when any token picked by the reference compares equal to the value sub-term.
    ''' </summary>
    Friend NotInheritable Class JsonContains
        Inherits BooleanTerm

        ''' <summary>
        ''' The reference consumes the leading sub-terms that locate the document and path; Ref.Skip
        ''' counts them, so the value sub-term sits right after them.
        ''' </summary>
        Private ReadOnly Ref As JTokenRef
        Private ReadOnly ValueTerm As Term
        Private ReadOnly IgnoreCase As Boolean

        Private Sub New(node As TreeNode)
            MyBase.New(node)

            Me.Ref = New JTokenRef(node, True)

            ' Example: with Skip = 2 the node needs at least three sub-terms and the value is
            ' SubTerms(2); with too few, the error states Skip + 1 as the required count,
            ' pluralised unless that count is 1.
            If node.SubTerms.Count > Me.Ref.Skip Then
                Me.ValueTerm = node.SubTerms(Me.Ref.Skip)
            Else
                Dim count = Me.Ref.Skip + 1
                Throw New RuleException(node, "({0}) must contain {1} sub-term{2}.", node.Keyword,
                                                        count, If(count <> 1, "s", String.Empty))
            End If

            ' Read once from the node and passed to every comparison below.
            Me.IgnoreCase = node.IgnoreCase
        End Sub

        Protected Overrides Function GetBooleanValue(ctx As Context) As Boolean?
            ' One wrapper term is reused for all tokens and only its Value changes, so each
            ' token's text reaches CompareTo as an ordinary string term; the wrapper is local to
            ' this call, so evaluations never share it.
            Dim data = New StringValue(Me.Node)

            For Each it In Me.SelectTokens(ctx)
                ' set term value to be returned
                data.Value = CStr(it)

                ' A comparison result of Nothing counts as no match, and the loop moves on to the
                ' next token.
                Dim cmp = Me.ValueTerm.CompareTo(ctx, data, Me.IgnoreCase)
                If cmp.HasValue AndAlso cmp.Value = 0 Then
                    Return True
                End If
            Next

            ' Reached when nothing matched or nothing was selected; this term never yields
            ' Nothing.
            Return False
        End Function

        ''' <summary>
        ''' Runs the JSONPath query against the root. When the query yields exactly one token and it
        ''' is an array, the array itself is returned, so callers iterate its elements. For example,
        ''' a path to one list [1,2,3] gives three tokens, just as a path matching three separate
        ''' values does.
        ''' </summary>
        Private Function SelectTokens(ctx As Context) As IEnumerable(Of JToken)
            Dim root = Me.Ref.GetRoot(ctx)

            Dim path = Me.Ref.GetPath(ctx)
            Dim enumerable = root.SelectTokens(path)
            ' A single non-array match, such as one string or one object, passes through unchanged
            ' as a one-item sequence, and arrays within a multi-token result are never unwrapped.
            If enumerable.Count = 1 Then
                Dim tok = enumerable.First
                If tok.Type = JTokenType.Array Then
                    Return tok
                End If
            End If

            Return enumerable
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("json-contains", 1, 3)

                Me.RegisterStringTerm("id", 0, 1)
                Me.RegisterStringTerm("path", 0, 1)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New JsonContains(node)
            End Function
        End Class

        ''' <summary>
        ''' Minimal string term whose Value is set from outside just before each comparison, so
        ''' CompareTo sees the current token's text.
        ''' </summary>
        Private NotInheritable Class StringValue
            Inherits StringTerm

            Friend Value As String

            Friend Sub New(node As TreeNode)
                MyBase.New(node)
            End Sub

            Protected Overrides Function GetStringValue(ctx As Context) As String
                Return Me.Value
            End Function
        End Class

    End Class

    ''' <summary>
    ''' Joins the scalar tokens picked by the reference into one string.
    ''' </summary>
    Friend NotInheritable Class JsonList
        Inherits StringTerm

        ''' <summary>
        ''' Only these scalar kinds are written; objects, arrays, nulls and other kinds are skipped
        ''' entirely and add no separator.
        ''' </summary>
        Private Shared ReadOnly ValidTypes As HashSet(Of JTokenType) =
            New HashSet(Of JTokenType)({
                JTokenType.Boolean,
                JTokenType.[Date],
                JTokenType.Float,
                JTokenType.[Integer],
                JTokenType.[String]})

        Private ReadOnly Ref As JTokenRef
        ''' <summary>
        ''' Optional composite format from "fmt", in which the token is argument {0}; Nothing means
        ''' the token is appended as is.
        ''' </summary>
        Private ReadOnly Format As String
        ''' <summary>
        ''' From "lf", False by default; when True, a line break follows each separator.
        ''' </summary>
        Private ReadOnly Linefeeds As Boolean
        Private ReadOnly Separator As String

        Private Sub New(node As TreeNode)
            MyBase.New(node)

            Me.Ref = New JTokenRef(node, True)
            Me.Format = node.GetString("fmt", Nothing)
            Me.Linefeeds = node.GetBoolean("lf", False)

            ' The join separator, with "," passed as the fallback.
            Me.Separator = node.GetJoinSeparator(",")
        End Sub

        Protected Overrides Function GetStringValue(ctx As Context) As String
            Dim text As New Text.StringBuilder
            ' first flips only when a valid token is written, so skipped tokens never cause a
            ' leading or doubled separator: for 1, null, 2 the result is "1,2".
            Dim first = True

            For Each it In Me.SelectTokens(ctx)
                If ValidTypes.Contains(it.Type) Then
                    If Not first Then
                        If Me.Linefeeds Then
                            ' AppendLine writes the separator and then a newline, so with "," the
                            ' items come out as "1," on one line and "2" on the next.
                            text.AppendLine(Me.Separator)
                        Else
                            text.Append(Me.Separator)
                        End If
                    End If
                    first = False

                    If Me.Format Is Nothing Then
                        text.Append(it)
                    Else
                        text.AppendFormat(Me.Format, it)
                    End If
                End If
            Next

            ' When no valid tokens are found the result is an empty string, not Nothing.
            Return text.ToString
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("json-list", 0, 2)

                Me.RegisterStringTerm("id")
                Me.RegisterStringTerm("path")

                Me.OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New JsonList(node)
            End Function
        End Class

        ''' <summary>
        ''' Same array-unwrapping rule as JsonContains, but as an iterator: the root and path are
        ''' resolved only once the caller starts enumerating.
        ''' </summary>
        Private Iterator Function SelectTokens(ctx As Context) As IEnumerable(Of JToken)
            Dim root = Me.Ref.GetRoot(ctx)

            Dim path = Me.Ref.GetPath(ctx)
            Dim enumerable = root.SelectTokens(path)
            If enumerable.Count = 1 Then
                Dim tok = enumerable.First
                If tok.Type = JTokenType.Array Then
                    enumerable = tok
                End If
            End If

            For Each it In enumerable
                Yield it
            Next
        End Function

    End Class

    ''' <summary>
    ''' Names the kind of the selected token in lower case, such as "string", "integer", "array" or
    ''' "null".
    ''' </summary>
    Friend NotInheritable Class TokenType
        Inherits StringTerm

        Private ReadOnly Ref As JTokenRef

        Private Sub New(node As TreeNode)
            MyBase.New(node)

            Me.Ref = New JTokenRef(node, True)
        End Sub

        Protected Overrides Function GetStringValue(ctx As Context) As String
            Dim token = Me.Ref.SelectToken(ctx)
            If token Is Nothing Then
                ' A missing token yields Nothing rather than a type name.
                Return Nothing
            End If

            Return token.Type.ToString.ToLower
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("json-type", 0, 2)

                Me.RegisterStringTerm("id")
                Me.RegisterStringTerm("path")

                Me.OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New TokenType(node)
            End Function
        End Class

    End Class

    Friend NotInheritable Class IsTokenType
        Inherits BooleanTerm

        Private ReadOnly Ref As JTokenRef
        ''' <summary>
        ''' Parsed from the "type" attribute; the Nothing default is the enum's zero value.
        ''' </summary>
        Private ReadOnly TokenType As JTokenType

        Private Sub New(node As TreeNode)
            MyBase.New(node)

            Me.Ref = New JTokenRef(node, True)
            Me.TokenType = node.GetEnum(Of JTokenType)("type", Nothing)
        End Sub

        Protected Overrides Function GetBooleanValue(ctx As Context) As Boolean?
            Dim token = Me.Ref.SelectToken(ctx)
            If token Is Nothing Then
                ' A missing token counts as a mismatch, so the result is never Nothing.
                Return False
            End If

            ' The kinds must match exactly, so an Integer token does not match Float.
            Return token.Type = Me.TokenType
        End Function


        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("is-json-type", 0, 2)

                Me.RegisterStringTerm("id")
                Me.RegisterStringTerm("path")

                Me.OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New IsTokenType(node)
            End Function
        End Class

    End Class

    ''' <summary>
    ''' Reads the selected token as a Decimal and, through AssignTo, writes another term's decimal
    ''' value back into it.
    ''' </summary>
    Friend NotInheritable Class DecimalToken
        Inherits DecimalTerm

        Private ReadOnly Ref As JTokenRef

        Private Sub New(node As TreeNode)
            MyBase.New(node)

            Me.Ref = New JTokenRef(node, True)
        End Sub

        ''' <summary>
        ''' If the reference selects no token, nothing is written and no new node is created.
        ''' </summary>
        Public Overrides Sub AssignTo(ctx As Context, that As Term)
            Dim token = Me.Ref.SelectToken(ctx)
            If token Is Nothing Then
                Return
            End If

            Dim value = that.GetDecimal(ctx)
            If value.HasValue Then
                token.Replace(value.Value)
            Else
                token.Replace(Nothing)
            End If
        End Sub

        Protected Overrides Function GetDecimalValue(ctx As Context) As Decimal?
            Dim token = Me.Ref.SelectToken(ctx)
            ' A missing token and an explicit JSON null both read as Nothing, so callers cannot
            ' tell them apart.
            If token Is Nothing OrElse token.Type = JTokenType.[Null] Then
                Return Nothing
            End If

            Try
                Return CDec(token)
            Catch ex As Exception
                ' Any conversion failure, such as a non-numeric string or an object token, is
                ' rethrown as a RuleException tied to this node, carrying the original exception
                ' and the offending token.
                Throw New RuleException(Me.Node, ex, My.Resources.ERR_CONVERT_STRING_TO_DECIMAL, token)
            End Try
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("json-decimal", 0, 2)

                Me.RegisterStringTerm("id")
                Me.RegisterStringTerm("path")

                Me.OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New DecimalToken(node)
            End Function
        End Class

    End Class

    Friend NotInheritable Class DateToken
        Inherits DateTerm

        Private ReadOnly Ref As JTokenRef

        Private Sub New(node As TreeNode)
            MyBase.New(node)

            Me.Ref = New JTokenRef(node, True)
        End Sub

        ''' <summary>
        ''' Same write rule as DecimalToken.AssignTo, with the other term read through GetDate.
        ''' </summary>
        Public Overrides Sub AssignTo(ctx As Context, that As Term)
            Dim token = Me.Ref.SelectToken(ctx)
            If token Is Nothing Then
                Return
            End If

            Dim value = that.GetDate(ctx)
            If value.HasValue Then
                token.Replace(value.Value)
            Else
                token.Replace(Nothing)
            End If
        End Sub

        Protected Overrides Function GetDateValue(ctx As Context) As Date?
            Dim token = Me.Ref.SelectToken(ctx)
            If token Is Nothing OrElse token.Type = JTokenType.[Null] Then
                Return Nothing
            End If

            Try
                ' A token whose content cannot be turned into a date ends in the catch below.
                Return CDate(token)
            Catch ex As Exception
                Throw New RuleException(Me.Node, ex, My.Resources.ERR_CONVERT_STRING_TO_DATE, token)
            End Try
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("json-date", 0, 2)

                Me.RegisterStringTerm("id")
                Me.RegisterStringTerm("path")

                Me.OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New DateToken(node)
            End Function
        End Class

    End Class

    Friend NotInheritable Class BooleanToken
        Inherits BooleanTerm

        Private ReadOnly Ref As JTokenRef

        Private Sub New(node As TreeNode)
            MyBase.New(node)

            Me.Ref = New JTokenRef(node, True)
        End Sub

        ''' <summary>
        ''' Same write rule as DecimalToken.AssignTo, with the other term read through GetBoolean.
        ''' </summary>
        Public Overrides Sub AssignTo(ctx As Context, that As Term)
            Dim token = Me.Ref.SelectToken(ctx)
            If token Is Nothing Then
                Return
            End If

            Dim value = that.GetBoolean(ctx)
            If value.HasValue Then
                token.Replace(value.Value)
            Else
                token.Replace(Nothing)
            End If
        End Sub

        Protected Overrides Function GetBooleanValue(ctx As Context) As Boolean?
            Dim token = Me.Ref.SelectToken(ctx)
            If token Is Nothing OrElse token.Type = JTokenType.[Null] Then
                Return Nothing
            End If

            Try
                ' A token that is neither a boolean nor convertible to one ends in the catch below
                ' and is reported with the boolean error text.
                Return CBool(token)
            Catch ex As Exception
                Throw New RuleException(Me.Node, ex, My.Resources.ERR_CONVERT_STRING_TO_BOOL, token)
            End Try
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("json-bool", 0, 2)

                Me.RegisterStringTerm("id")
                Me.RegisterStringTerm("path")

                Me.OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New BooleanToken(node)
            End Function
        End Class

    End Class

    ''' <summary>
    ''' Counts tokens under the array-unwrapping rule: a path to one array of five elements gives 5,
    ''' a path to one scalar or object gives 1, and no match gives 0.
    ''' </summary>
    Friend NotInheritable Class JsonCount
        Inherits IntegerTerm

        Private ReadOnly Ref As JTokenRef

        Private Sub New(node As TreeNode)
            MyBase.New(node)

            Me.Ref = New JTokenRef(node, True)
        End Sub

        Protected Overrides Function GetIntegerValue(ctx As Context) As Integer?
            Dim enumerable = Me.SelectTokens(ctx)
            Return enumerable.Count
        End Function

        ''' <summary>
        ''' Same selection as JsonContains.SelectTokens, so json-count reports exactly as many
        ''' tokens as json-contains would test for the same path.
        ''' </summary>
        Private Function SelectTokens(ctx As Context) As IEnumerable(Of JToken)
            Dim root = Me.Ref.GetRoot(ctx)

            Dim path = Me.Ref.GetPath(ctx)
            Dim enumerable = root.SelectTokens(path)
            If enumerable.Count = 1 Then
                Dim tok = enumerable.First
                If tok.Type = JTokenType.Array Then
                    Return tok
                End If
            End If

            Return enumerable
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New("json-count", 0, 2)

                Me.RegisterStringTerm("id")
                Me.RegisterStringTerm("path")

                Me.OnlyLocalTerms = True
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New JsonCount(node)
            End Function
        End Class

    End Class

    ''' <summary>
    ''' True when the context holds a JSON document under this node's ID.
    ''' </summary>
    Friend NotInheritable Class IsJSON
        Inherits BooleanTerm

        Private ReadOnly ID As String

        Private Sub New(node As TreeNode)
            MyBase.New(node)

            ' The ID is fixed at construction, but the lookup runs on each evaluation, so the
            ' answer reflects the context at that moment.
            Me.ID = node.GetID()
        End Sub

        Protected Overrides Function GetBooleanValue(ctx As Context) As Boolean?
            Return ctx.JTokens.IsDefined(Me.Node, Me.ID)
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                ' No sub-terms; the ID comes from the node itself.
                MyBase.New("is-json", 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Term
                Return New IsJSON(node)
            End Function
        End Class

    End Class

End Namespace
