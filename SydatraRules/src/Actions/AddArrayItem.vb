' Appends the values of the node's remaining sub-terms as items to a JSON array that must already
' exist at the resolved path. The factory accepts the action under two names. The JTokenRef built
' in the constructor supplies the root, the path and the count of leading sub-terms it consumed. A
' missing or non-array target raises a RuleException, while a missing root or a blank path does
' nothing.
Imports Newtonsoft.Json.Linq
Imports Sydatra.Rules.Internals

Namespace Actions
    ''' <summary>
    ''' Adds one or more values as items to an existing array.
    ''' </summary>
    Friend NotInheritable Class AddArrayItem
        Inherits ActionBase

        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New({"json-add-item", "json-add-array-item"}, 0, Integer.MaxValue)
                Me.RegisterStringTerm("id", 0, 1)
                Me.RegisterStringTerm("path", 0, 1)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Internals.Action
                Return New AddArrayItem(node)
            End Function
        End Class

        Private ReadOnly Ref As JTokenRef

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            Me.Ref = New JTokenRef(node, True)
        End Sub

        Protected Overrides Function Execute(ctx As Context) As Control
            AddArrayItems(ctx)

            Return Control.Continue
        End Function

        Private Sub AddArrayItems(ctx As Context)
            Dim root As JToken = Me.Ref.GetRoot(ctx)
            Dim path As String
            Dim nav As JToken
            Dim arr As JArray

            If root Is Nothing Then Return

            path = Me.Ref.GetTokenPath(ctx)
            If String.IsNullOrWhiteSpace(path) Then Return

            nav = root.SelectToken(path)

            If nav Is Nothing Then
                Throw New RuleException(Me.Node, My.Resources.ERR_JSON_PATH_NOT_FOUND, path)
            End If

            If Not TypeOf nav Is JArray Then
                Throw New RuleException(Me.Node, My.Resources.ERR_JSON_PATH_NOT_ARRAY, path)
            End If

            arr = DirectCast(nav, JArray)

            ' Skipping Ref.Skip sub-terms leaves only the value terms. Each is evaluated in turn,
            ' so the items keep their written order.
            For Each t In Me.Node.SubTerms.Skip(Me.Ref.Skip)
                Dim val As Object = t.GetValue(ctx)

                ' Non-null values are converted with JToken.FromObject. A null value is added as a
                ' JSON null item rather than skipped.
                If val IsNot Nothing Then
                    arr.Add(JToken.FromObject(val))
                Else
                    arr.Add(CType(Nothing, JToken))
                End If
            Next

        End Sub

    End Class
End Namespace
