' Adds a new named property with a computed value to a JSON object found by a path, and refuses to
' overwrite anything that already exists. The constructor builds a JTokenRef and takes the first
' sub-term after those it consumed as an optional value term. On execution, the root and the path
' are resolved and the path is split at its last dot into a parent and a property name. The parent
' must be an object.
Imports Newtonsoft.Json.Linq
Imports Sydatra.Rules.Internals

Namespace Actions
    ''' <summary>
    ''' Adds a value to the specified token path.
    ''' </summary>
    Friend NotInheritable Class AddProperty
        Inherits ActionBase

        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New({"json-add", "json-add-property"}, 0, 3)
                Me.RegisterStringTerm("id", 0, 1)
                Me.RegisterStringTerm("path", 0, 1)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Internals.Action
                Return New AddProperty(node)
            End Function
        End Class

        Private ReadOnly Ref As JTokenRef
        Private ReadOnly ValueTerm As Term

        Private Sub New(node As TreeNode)
            MyBase.New(node)

            Me.Ref = New JTokenRef(node, True)

            ' ValueTerm stays Nothing when no sub-term follows the reference terms, which later
            ' yields a null property value.
            If node.SubTerms.Count > Me.Ref.Skip Then
                Me.ValueTerm = node.SubTerms(Me.Ref.Skip)
            End If
        End Sub

        Protected Overrides Function Execute(ctx As Context) As Control
            AddNewProperty(ctx)

            Return Control.Continue
        End Function

        Private Sub AddNewProperty(ctx As Context)
            Dim root As JToken = Me.Ref.GetRoot(ctx)

            If root Is Nothing Then Return

            Dim path As String = Me.Ref.GetTokenPath(ctx)
            If String.IsNullOrWhiteSpace(path) Then Return

            Dim nav As JToken = root.SelectToken(path)

            ' Unlike the array and object adders, any existing token at the path is an error, even
            ' an array.
            If nav IsNot Nothing Then
                Throw New RuleException(Me.Node, My.Resources.ERR_JSON_PATH_EXISTS, path)
            End If

            ' Example: "cfg.timeout" adds property "timeout" to the object at "cfg", and "timeout"
            ' alone adds it to the root.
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

            ' A missing parent has already raised an error. Here, an existing parent that is an
            ' array or a plain value is rejected.
            If Not TypeOf toNav Is JObject Then
                Throw New RuleException(Me.Node, My.Resources.ERR_JSON_PATH_NOT_OBJECT, path)
            End If

            Dim obj As JObject = TryCast(toNav, JObject)
            Dim val As Object = Me.ValueTerm?.GetValue(ctx)

            If val IsNot Nothing Then
                obj.Add(name, JToken.FromObject(val))
                Return
            End If

            ' A null result, or a missing value term, is stored as a JSON null property.
            obj.Add(name, Nothing)

        End Sub

    End Class
End Namespace
