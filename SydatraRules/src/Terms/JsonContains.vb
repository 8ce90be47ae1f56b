' Tests whether any JSON token selected by id and path compares equal to a value sub-term. The
' constructor takes the value term from just after the sub-terms used by the JTokenRef. GetBoolean
' walks the tokens from SelectTokens and wraps each one as a string term, so that the value term's
' own CompareTo does the comparison. It stops at the first match.
Imports Sydatra.Rules.Internals

Namespace Terms
''' <summary>
''' Determines whether the specified JSON property contains a value.
''' </summary>
Friend NotInheritable Class JsonContains : Inherits BooleanTerm

    ''' <summary>
    ''' <c>{'json-contains', [id] [path]?, instanceof?, sub-type?, ignore-case? }</c> 
    ''' </summary>
    Friend NotInheritable Class Factory : Inherits TermFactory

        ''' <summary>
        ''' Creates a new <see cref="JsonContains"/> expression processor.
        ''' </summary>
        Friend Sub New()
            MyBase.New("json-contains", 1, 3)
            RegisterStringTerm("id", 0, 1)
            RegisterStringTerm("path", 0, 1)
        End Sub

        ''' <inheritdoc/>
        Public Overrides Function Create(node As TreeNode) As Term
            Return New JsonContains(node)
        End Function

    End Class

    ''' <summary>
    ''' A private adapter that exposes a mutable string through StringTerm; GetBoolean reuses a
    ''' single instance for every token.
    ''' </summary>
    Private NotInheritable Class StringValue : Inherits StringTerm
        Friend Value As String
        Friend Sub New(node As TreeNode)
            MyBase.New(node)
        End Sub
        Public Overrides Function GetString(ctx As Context) As String
            Return Value
        End Function
    End Class

    Private Sub New(node As TreeNode)
        MyBase.New(node)
        Me.Ref = New JTokenRef(node, True)
        ' The value term is the sub-term at index Ref.Skip. For example, with Skip 2 at least
        ' three sub-terms are needed, and the error message reports that count.
        If node.SubTerms.Count > Me.Ref.Skip Then
            Me.ValueTerm = node.SubTerms(Me.Ref.Skip)
        Else
            Dim count = Me.Ref.Skip + 1
            Throw New RuleException(node, "({0}) must contain {1} sub-term{2}.",
                                    node.Keyword, count, If(count = 1, String.Empty, "s"))
        End If
        Me.IgnoreCase = node.IgnoreCase
    End Sub

    Private ReadOnly Ref As JTokenRef
    Private ReadOnly ValueTerm As Term
    Private ReadOnly IgnoreCase As Boolean

    Public Overrides Function GetBoolean(ctx As Context) As Boolean?
        Dim value As New StringValue(Node)
        For Each token In SelectTokens(ctx)
            value.Value = CStr(token)
            Dim cmp = Me.ValueTerm.CompareTo(ctx, value, Me.IgnoreCase)
            ' A comparison that gives Nothing counts as no match and does not end the search.
            If cmp.HasValue AndAlso cmp = 0 Then
                Return True
            End If
        Next
        Return False
    End Function

    Private Function SelectTokens(ByVal ctx As Context) As IEnumerable(Of Newtonsoft.Json.Linq.JToken)
        Dim root = Me.Ref.GetRoot(ctx)
        ' A missing root or a blank path gives no tokens, so the term evaluates to False.
        If root Is Nothing Then Return Linq.Enumerable.Empty(Of Newtonsoft.Json.Linq.JToken)()
        Dim path = Me.Ref.GetTokenPath(ctx)
        If String.IsNullOrWhiteSpace(path) Then Return Linq.Enumerable.Empty(Of Newtonsoft.Json.Linq.JToken)()
        Dim tokens = root.SelectTokens(path)
        ' When the path selects exactly one array, its elements are searched instead of the array
        ' itself, so a path to an array property tests its items.
        If tokens.Count = 1 AndAlso tokens.First.Type = Newtonsoft.Json.Linq.JTokenType.Array Then
            Return tokens.First
        Else
            Return tokens
        End If
    End Function

End Class
End Namespace
