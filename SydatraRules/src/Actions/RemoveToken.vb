' Removes the JSON token selected by a JTokenRef from its tree. A value, array or object that is
' an item of an array is removed from that array. Otherwise the token's parent is removed, so for
' a property value the whole property disappears from its object. A path that selects nothing
' leaves the tree unchanged.
Imports Newtonsoft.Json.Linq
Imports Sydatra.Rules.Internals

Namespace Actions
    ''' <summary>
    ''' Removes a JToken at the specified path.
    ''' </summary>
    Friend NotInheritable Class RemoveToken
        Inherits ActionBase

        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New("json-remove", 0, 2)
                Me.RegisterStringTerm("id")
                Me.RegisterStringTerm("path")
            End Sub

            Public Overrides Function Create(node As TreeNode) As Internals.Action
                Return New RemoveToken(node)
            End Function
        End Class

        Private ReadOnly Ref As JTokenRef

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            Me.Ref = New JTokenRef(node, True)
        End Sub

        Protected Overrides Function Execute(ctx As Context) As Control
            Dim token As JToken = Ref.SelectToken(ctx)
            If token IsNot Nothing Then Remove(token)

            Return Control.Continue
        End Function

        Private Sub Remove(token As JToken)
            If TypeOf token Is JValue Then
                ' A value under a property has the JProperty as its parent, so removing that
                ' parent deletes the name together with the value.
                If TypeOf token.Parent Is JArray Then
                    DirectCast(token.Parent, JArray).Remove(token)
                    Return
                End If

                token.Parent.Remove()
                Return
            End If

            ' Arrays and objects follow the same rule as plain values.
            If TypeOf token Is JArray Then
                If TypeOf token.Parent Is JArray Then
                    DirectCast(token.Parent, JArray).Remove(token)
                    Return
                End If

                token.Parent.Remove()
                Return
            End If

            If TypeOf token Is JObject Then
                If TypeOf token.Parent Is JArray Then
                    DirectCast(token.Parent, JArray).Remove(token)
                    Return
                End If

                token.Parent.Remove()
            End If

        End Sub

    End Class
End Namespace
