Imports System.IO
Imports Newtonsoft.Json.Linq
Imports Sydatra.Rules.Internals

Namespace Library

    'json-add-item
    '[JSON ADD ARRAY ITEM]
    'Adds the values of the remaining terms to the specified array, or to the root if no path is given.
    '[id]	[id]	STRING	Optional ID of the JSON tree.
    'path	[path]	STRING	Optional path to the array.
    Friend NotInheritable Class AddArrayItem
        Inherits ActionBase

        Private ReadOnly Ref As JTokenRef

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
            Me.Ref = New JTokenRef(node, False)
        End Sub

        Protected Overrides Function Execute(ByVal ctx As Context) As Control
            Me.AddArrayItems(ctx)
            Return Control.Continue
        End Function

        Private Sub AddArrayItems(ByVal ctx As Context)
            Dim tree As JToken = Me.Ref.GetRoot(ctx)
            Dim path As String = Me.Ref.GetPath(ctx)

            'Select the target array; without a path, the root is used
            Dim target As JToken = Nothing
            ' A blank path targets the root itself, which must then be an array.
            If String.IsNullOrWhiteSpace(path) Then
                target = tree
            Else
                ' SelectToken returns Nothing when nothing matches and throws JsonException when
                ' several tokens match.
                target = tree.SelectToken(path)
                If target Is Nothing Then
                    Throw New RuleException(Me.Node, My.Resources.Resources.ERR_JSON_PATH_NOT_FOUND, path)
                End If
            End If

            ' A path that resolves to anything other than an array is an error; with no path the
            ' message gets a blank path.
            Dim arr As JArray = TryCast(target, JArray)
            If arr Is Nothing Then
                Throw New RuleException(Me.Node, My.Resources.Resources.ERR_JSON_PATH_NOT_ARRAY, path)
            End If

            'Add each value to the array
            For Each item As Term In Me.Node.SubTerms.Skip(Me.Ref.Skip)
                Dim o As Object = item.GetValue(ctx)
                ' A null value is still added as a JSON null, so it takes a slot in the array.
                If o IsNot Nothing Then
                    arr.Add(JToken.FromObject(o))
                Else
                    arr.Add(Nothing)
                End If
            Next
        End Sub

        Friend NotInheritable Class Factory : Inherits ActionFactory
            Friend Sub New()
                MyBase.New("json-add-item", New String() {"json-add-array-item"}, 0, Int32.MaxValue, 0, 0)
                Me.RegisterStringTerm("id", 0, 1)
                Me.RegisterStringTerm("path", 0, 1)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Internals.Action
                Return New AddArrayItem(node)
            End Function
        End Class
    End Class

    'json-add-array
    '[JSON ADD ARRAY]
    'Adds the specified array to the specified object or array. At least one of "Path" or Value must be present. The object to which the array is added (parent) is determined as follows: 1) If path is an array element, then the array is added after the element. 2) If path is a property, then the array is added to that property. 3) If neither path nor value are specified, then the array is added to the root.
    '[id]	[id]	STRING	Optional ID of the JSON tree. If the value is empty, it will be assumed to be "".
    'path	[path]	STRING	Optional path to the parent object.
    Friend NotInheritable Class AddArray
        Inherits ActionBase

        Private ReadOnly Ref As JTokenRef

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
            Me.Ref = New JTokenRef(node, True)
        End Sub

        Protected Overrides Function Execute(ByVal ctx As Context) As Control
            Dim tree As JToken = Me.Ref.GetRoot(ctx)
            Dim path As String = Me.Ref.GetPath(ctx)

            'Select the target as specified by the path
            Dim parent As JToken = tree.SelectToken(path)

            'Create a JSON array
            Dim newArray As New JArray()

            ' An existing token at the path is accepted only when it is an array; the new array is
            ' appended to it. Any other existing token is an error.
            If parent IsNot Nothing Then
                Dim tArr As JArray = TryCast(parent, JArray)
                If tArr IsNot Nothing Then
                    'Add the new array to the parent array
                    tArr.Add(newArray)
                Else
                    'The path points to an existing value.
                    Throw New RuleException(Me.Node, My.Resources.Resources.ERR_JSON_PATH_EXISTS, path)
                End If
            Else
                'Get this array's parent. In this case we expect it to be an object
                Dim field As String = Nothing
                ' If the path does not resolve, its parent must be an object. GetParent fills
                ' field, which becomes the new property's name.
                Dim obj As JObject = TryCast(Me.Ref.GetParent(tree, path, field), JObject)
                If obj Is Nothing Then
                    'The parent is not an object.
                    Throw New RuleException(Me.Node, My.Resources.Resources.ERR_JSON_PATH_NOT_OBJECT, path)
                End If

                'Add the token to the parent object
                obj.Add(field, newArray)
            End If

            'If there are no actions to perform in the new array, return continue. Otherwise, execute actions using the new array.
            If Me.Node.HasActions() = False Then Return Control.Continue
            ' Nested actions run with the new array as their current token.
            Return ConsumeBreak(ctx.JTokens.ExecuteUsing(Me.Node, newArray))
        End Function

        Friend NotInheritable Class Factory : Inherits ActionFactory
            Friend Sub New()
                MyBase.New("json-add-array", 0, 2, 0, Int32.MaxValue)
                Me.RegisterStringTerm("id")
                Me.RegisterStringTerm("path")
                Me.OnlyLocalTerms = True
            End Sub

            'BeforeCreate
            Public Overrides Sub BeforeCreate(ByVal node As TreeNode, ByVal e As XElement)
                'Begin using JSON
                node.Context.BeginUsingJSON()
            End Sub

            'Create
            Public Overrides Function Create(ByVal node As TreeNode) As Internals.Action
                'Done using JSON
                node.Context.EndUsingJSON()
                ' EndUsingJSON here closes the BeginUsingJSON call made in BeforeCreate, so the
                ' two must stay paired.
                Return New AddArray(node)
            End Function
        End Class
    End Class

    'json-add-object
    '[JSON ADD OBJECT]
    'Adds an object for its value to the specified container (object or array), or to the root. At least one of "Path" or Value must be present. The object to which the array is added (parent) is determined as follows: 1) If path is an array element, then the array is added after the element.  2) If path is a property, then the array is added to that property. 3) If neither path nor value are specified, then the array is added to the root.
    '[id]	[id]	STRING	Optional ID of the JSON tree. If the value is empty, it will be assumed to be "".
    'path	[path]	STRING	Optional path to the parent object.
    Friend NotInheritable Class AddObject
        Inherits ActionBase

        Private ReadOnly Ref As JTokenRef

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
            Me.Ref = New JTokenRef(node, True)
        End Sub

        Protected Overrides Function Execute(ByVal ctx As Context) As Control
            Dim tree As JToken = Me.Ref.GetRoot(ctx)
            Dim path As String = Me.Ref.GetPath(ctx)

            'Select the target as specified by the path
            Dim parent As JToken = tree.SelectToken(path)

            'Create a JSON object
            Dim jobj As New JObject()

            ' As in json-add-array, only an existing array accepts the new object, which is
            ' appended at its end.
            If parent IsNot Nothing Then
                Dim tArr As JArray = TryCast(parent, JArray)
                If tArr IsNot Nothing Then
                    'Add the new object to the parent array
                    tArr.Add(jobj)
                Else
                    'The path points to an existing value.
                    Throw New RuleException(Me.Node, My.Resources.Resources.ERR_JSON_PATH_EXISTS, path)
                End If
            Else
                'Get this object's parent. In this case we expect it to be a container: array or object
                Dim field As String = Nothing
                ' Unlike json-add-array, the parent here may be an object or an array.
                Dim c As JToken = Me.Ref.GetParent(tree, path, field)

                Select Case c.Type
                    Case JTokenType.Object
                        'Add the token to the parent object
                        CType(c, JObject).Add(field, jobj)

                    ' For an array parent, field is not used; the object always goes at the end.
                    Case JTokenType.Array
                        'Add the token to the parent array
                        CType(c, JArray).Add(jobj)

                    Case Else
                        'One of the following conditions occurred:
                        '1. The parent exists, but it is not a container.
                        '2. 'field' does not denote a valid index/property.
                        Throw New RuleException(Me.Node, My.Resources.Resources.ERR_JSON_PATH_NOT_CONTAINER, path)
                End Select

            End If

            'If there are no actions to perform in the new object, return continue. Otherwise, execute actions using the new object.
            If Me.Node.HasActions() = False Then Return Control.Continue
            ' Nested actions run with the new object as their current token.
            Return ConsumeBreak(ctx.JTokens.ExecuteUsing(Me.Node, jobj))
        End Function

        Friend NotInheritable Class Factory : Inherits ActionFactory
            Friend Sub New()
                MyBase.New("json-add-object", 0, 2, 0, Int32.MaxValue)
                Me.RegisterStringTerm("id")
                Me.RegisterStringTerm("path")
                Me.OnlyLocalTerms = True
            End Sub

            'BeforeCreate
            Public Overrides Sub BeforeCreate(ByVal node As TreeNode, ByVal e As XElement)
                'Begin using JSON
                node.Context.BeginUsingJSON()
            End Sub

            'Create
            Public Overrides Function Create(ByVal node As TreeNode) As Internals.Action
                'Done using JSON
                node.Context.EndUsingJSON()
                Return New AddObject(node)
            End Function
        End Class
    End Class

End Namespace
