' Counts the elements of a JSON array. It fetches a token from the context by id, then selects a
' path inside that token. A missing token, a blank path or a non-array result gives 0, so
' GetInteger never returns Nothing.
Imports Sydatra.Rules.Internals
Imports Newtonsoft.Json.Linq

Namespace Terms

    Friend NotInheritable Class ArrayCount
        Inherits IntegerTerm

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Internals.Term
        Private ReadOnly Path As String
        Private ReadOnly PathTerm As Internals.Term

        ''' <summary>
        ''' The id and the path each come from a child term, or from the attribute when that term is
        ''' absent. A missing attribute then throws a compile error.
        ''' </summary>
        Private Sub New(node As Internals.TreeNode)
            MyBase.New(node)
            IDTerm = node.GetTerm("id", False)
            If IDTerm Is Nothing Then ID = node.GetID()
            PathTerm = node.GetTerm("path", False)
            If PathTerm Is Nothing Then Path = node.GetPath()
        End Sub

        Public Overrides Function [GetInteger](ctx As Context) As Integer?
            Dim token As JToken = GetToken(ctx)
            If token Is Nothing Then Return 0
            If token.Type <> JTokenType.Array Then Return 0
            Dim arr As JArray = DirectCast(token, JArray)
            Return arr.Count
        End Function

        Private Function GetToken(ctx As Context) As JToken
            Dim token As JToken = ctx.JTokens.GetToken(Node, ID, IDTerm)
            If token Is Nothing Then Return Nothing
            Dim tokenPath As String = Me.Path
            ' When the path term exists but has no value, Path is still Nothing, the whitespace
            ' check returns Nothing and the count is 0.
            If PathTerm?.HasValue(ctx) Then tokenPath = PathTerm.GetString(ctx)
            If String.IsNullOrWhiteSpace(tokenPath) Then Return Nothing
            Return token.SelectToken(tokenPath)
        End Function

        Friend NotInheritable Class Factory
            Inherits TermFactory

            Friend Sub New()
                MyBase.New({"json-count"}, 0, 2)
                RegisterLocalTerm("id", 0, 0, Nothing)
                RegisterLocalTerm("path", 0, 1, Format.Factory.Instance)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Internals.Term
                Return New ArrayCount(node)
            End Function

        End Class

    End Class

End Namespace
