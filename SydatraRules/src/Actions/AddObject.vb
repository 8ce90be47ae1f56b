' Creates an empty JSON object at a path inside a JSON token tree. If the path already resolves to
' an array, the new object is appended to it as an item; any other existing token raises an error.
' Otherwise the path is split at its last dot into a parent path and a property name. An object
' parent receives the new object as a named property, and an array parent receives it as an item.
' The root and the path come from a JTokenRef that is resolved on each execution.
Imports Newtonsoft.Json.Linq
Imports Sydatra.Rules.Internals

Namespace Actions
    ''' <summary>
    ''' Adds an object as a property to an object or as an item of an array.
    ''' </summary>
    Friend NotInheritable Class AddObject
        Inherits ActionBase

        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New("json-add-object", 0, 2)
                Me.RegisterStringTerm("id")
                Me.RegisterStringTerm("path")
            End Sub

            Public Overrides Function Create(node As TreeNode) As Internals.Action
                Return New AddObject(node)
            End Function
        End Class

        Private ReadOnly Ref As JTokenRef

        Private Sub New(node As TreeNode)
            MyBase.New(node)
            Me.Ref = New JTokenRef(node, True)
        End Sub

        Protected Overrides Function Execute(ctx As Context) As Control
            AddNewObject(ctx)

            Return Control.Continue
        End Function

        Private Sub AddNewObject(ctx As Context)
            Dim root As JToken = Me.Ref.GetRoot(ctx)

            ' A missing root or a blank path leaves the tree untouched.
            If root Is Nothing Then Return

            Dim path As String = Me.Ref.GetTokenPath(ctx)
            If String.IsNullOrWhiteSpace(path) Then Return

            Dim nav As JToken = root.SelectToken(path)

            If nav IsNot Nothing Then
                If TypeOf nav Is JArray Then
                    DirectCast(nav, JArray).Add(New JObject())
                    Return
                End If

                Throw New RuleException(Me.Node, My.Resources.ERR_JSON_PATH_EXISTS, path)
            End If

            ' Example: "order.lines" gives parent path "order" and name "lines", while "lines"
            ' alone targets the root.
            Dim i As Integer = path.LastIndexOf("."c)
            Dim name As String
            Dim toNav As JToken

            If (i < 0) Then
                name = path
                toNav = root
            Else
                name = path.Substring(i + 1)
                path = path.Substring(0, i)
                toNav = root.SelectToken(path)

                If toNav Is Nothing Then
                    Throw New RuleException(Me.Node, My.Resources.ERR_JSON_PATH_NOT_FOUND, path)
                End If
            End If

            If TypeOf toNav Is JObject Then
                DirectCast(toNav, JObject).Add(name, New JObject())
                Return
            End If

            ' For an array parent the computed name is not used, and the object is simply
            ' appended. A parent that is a plain value receives nothing.
            If TypeOf toNav Is JArray Then
                DirectCast(toNav, JArray).Add(New JObject())
                Return
            End If

        End Sub

    End Class
End Namespace
