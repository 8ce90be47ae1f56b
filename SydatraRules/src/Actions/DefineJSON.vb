' Parses JSON text and defines the resulting token under the node's ID in the context's JTokens
' store. The text comes from a sub-term if there is one, otherwise from the node's own value. On
' execution, blank text falls back to an empty object. Other text is parsed with comments ignored
' and line info loaded.
Imports Sydatra.Rules.Internals
Imports Newtonsoft.Json.Linq

Namespace Actions
    ''' <summary>
    ''' Defines a new JSON token block on the local scope of the execution.
    ''' </summary>
    Friend NotInheritable Class DefineJSON
        Inherits ActionBase

        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New("define-json", 0, 1)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Internals.Action
                Return New DefineJSON(node)
            End Function
        End Class

        Private ReadOnly ID As String
        Private ReadOnly Value As String
        Private ReadOnly ValueTerm As Term

        Private Sub New(node As TreeNode)
            MyBase.New(node)

            Me.ID = node.GetID()

            ' If there is neither a sub-term nor a value, both fields stay Nothing and execution
            ' defines an empty object.
            If (node.SubTerms.Count > 0) Then
                Me.ValueTerm = node.SubTerms(0)
            ElseIf node.HasValue Then
                Me.Value = node.GetStringValue()
            End If
        End Sub

        Protected Overrides Function Execute(ctx As Context) As Control
            Dim json As String = GetJSON(ctx)
            Dim jt As JToken

            If String.IsNullOrWhiteSpace(json) Then
                jt = New JObject()
            Else
                ' JToken.Parse throws on malformed JSON, and the exception is not caught here.
                Dim setup As New JsonLoadSettings With {.CommentHandling = CommentHandling.Ignore, .LineInfoHandling = LineInfoHandling.Load}
                jt = JToken.Parse(json, setup)
            End If

            ctx.JTokens.Define(Me.Node, Me.ID, jt)

            Return Control.Continue
        End Function

        Private Function GetJSON(ctx As Context) As String
            If Me.ValueTerm Is Nothing Then
                Return Me.Value
            End If

            Return Me.ValueTerm.GetString(ctx)
        End Function
    End Class
End Namespace
