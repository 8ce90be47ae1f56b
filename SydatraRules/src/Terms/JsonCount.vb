' Counts the JSON tokens selected by an id and path. SelectTokens resolves the root and path
' through the JTokenRef on each call, and GetInteger counts what it yields. The result is zero,
' never Nothing, when the root is missing or the path is blank.
Imports Sydatra.Rules.Internals

Namespace Terms
''' <summary>
''' Count the number of JSON tokens.
''' </summary>
Friend NotInheritable Class JsonCount : Inherits IntegerTerm

    ''' <summary>
    ''' <c>{'json-count', [id] [path]?}</c> 
    ''' </summary>
    Friend NotInheritable Class Factory : Inherits TermFactory

        ''' <summary>
        ''' Creates a new <see cref="JsonCount"/> expression processor.
        ''' </summary>
        Friend Sub New()
            MyBase.New("json-count", 0, 2)
            RegisterStringTerm("id")
            RegisterStringTerm("path")
        End Sub

        ''' <inheritdoc/>
        Public Overrides Function Create(node As TreeNode) As Term
            Return New JsonCount(node)
        End Function

    End Class

    Private Sub New(node As TreeNode)
        MyBase.New(node)
        Me.Ref = New JTokenRef(node, True)
    End Sub

    Private ReadOnly Ref As JTokenRef

    Public Overrides Function GetInteger(ctx As Context) As Integer?
        Return SelectTokens(ctx).Count
    End Function

    Private Function SelectTokens(ByVal ctx As Context) As IEnumerable(Of Newtonsoft.Json.Linq.JToken)
        Dim root = Me.Ref.GetRoot(ctx)
        If root Is Nothing Then Return Linq.Enumerable.Empty(Of Newtonsoft.Json.Linq.JToken)()
        Dim path = Me.Ref.GetTokenPath(ctx)
        If String.IsNullOrWhiteSpace(path) Then Return Linq.Enumerable.Empty(Of Newtonsoft.Json.Linq.JToken)()
        Dim tokens = root.SelectTokens(path)
        ' A single selected array is unwrapped, so its elements are counted. A path to [1,2,3]
        ' gives 3, and a wildcard that matches three scalars also gives 3.
        If tokens.Count = 1 AndAlso tokens.First.Type = Newtonsoft.Json.Linq.JTokenType.Array Then
            Return tokens.First
        Else
            Return tokens
        End If
    End Function

End Class
End Namespace
