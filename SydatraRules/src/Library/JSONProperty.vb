Imports Newtonsoft.Json.Linq
Imports Sydatra.Rules.Internals

Namespace Library

    'json-add-property
    '[JSON ADD PROPERTY]
    'Adds the given name/value pair to the specified object.  Both "path" and value are required.  Path must point to a property and that property.
    '[id]	[id]	STRING	Optional ID of the JSON tree. If the value is empty, it will be assumed to be "".
    'path	path	STRING	Required path of the new property.
    'Value	[value]	STRING	Value of the new attribute.
    Friend NotInheritable Class AddProperty
        Inherits ActionBase

        Private ReadOnly Ref As JTokenRef
        Private ReadOnly ValueTerm As Term

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
            Me.Ref = New JTokenRef(node, True)
            ' The value is the first term after the reference terms. With no such term, ValueTerm
            ' stays Nothing and the property is added as JSON null.
            If node.SubTerms.Count > Me.Ref.Skip Then
                Me.ValueTerm = node.SubTerms(Me.Ref.Skip)
            End If
        End Sub

        Protected Overrides Function Execute(ByVal ctx As Context) As Control
            Me.AddNewProperty(ctx)
            Return Control.Continue
        End Function

        Private Sub AddNewProperty(ByVal ctx As Context)

            'Retrieve the tree
            Dim tree As JToken = Me.Ref.GetRoot(ctx)
            Dim path As String = Me.Ref.GetPath(ctx)

            'Select a token with the given path. This value must not exist; i.e., the property must be new.
            If tree.SelectToken(path) IsNot Nothing Then
                Throw New RuleException(Me.Node, My.Resources.Resources.ERR_JSON_PATH_EXISTS, path)
            End If

            'Get the parent of the value
            Dim field As String = Nothing
            ' Only an object can take the new property; an array parent is rejected.
            Dim parent As JObject = TryCast(Me.Ref.GetParent(tree, path, field), JObject)
            If parent Is Nothing Then
                Throw New RuleException(Me.Node, My.Resources.Resources.ERR_JSON_PATH_NOT_OBJECT, path)
            End If

            'Add the token to the parent object
            Dim o As Object = Me.ValueTerm?.GetValue(ctx)
            If o IsNot Nothing Then
                ' FromObject keeps the CLR type. For example, the string "5" stays a JSON string
                ' and a Decimal becomes a JSON number.
                parent.Add(field, JToken.FromObject(o))
            Else
                parent.Add(field, Nothing)
            End If
        End Sub

        Friend NotInheritable Class Factory : Inherits ActionFactory
            Friend Sub New()
                MyBase.New("json-add-property", New String() {"json-add"}, 0, 3, 0, 0)
                Me.RegisterStringTerm("id", 0, 1)
                Me.RegisterStringTerm("path", 0, 1)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Internals.Action
                Return New AddProperty(node)
            End Function
        End Class
    End Class

    'define-json
    '[DEFINE JSON]
    'Evaluates the given value as JSON and defines a new JSON file with the given ID.
    'ID [id]			String 		name of a new JSON tree
    '[Value]				String		Actions using this JSON will always use this variable. Adds a JSON attribute. If this value is undefined or blank, then a token whose type is "Object" is defined automatically. 
    Friend NotInheritable Class DefineJSON
        Inherits ActionBase

        Private ReadOnly ID As String
        Private ReadOnly Value As String
        Private ReadOnly ValueTerm As Term

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)
            Me.ID = node.GetID()

            'Find either the JSON from 1) value option 2) from node's children
            If node.SubTerms.Count > 0 Then
                Me.ValueTerm = node.SubTerms(0)
            Else
                If node.HasValue() Then Me.Value = node.GetStringValue()
            End If
        End Sub

        Protected Overrides Function Execute(ByVal ctx As Context) As Control

            'Get the JSON string from either 1) "value" option  2) from the rule node
            Dim json As String = Me.GetJSON(ctx)

            'Create the new JSON tree. If the json is blank, create an empty object. 
            Dim newTree As JToken = Nothing
            ' Null, empty or whitespace JSON defines an empty object instead of failing to parse.
            If String.IsNullOrWhiteSpace(json) Then
                newTree = New JObject()
            Else
                ' JSON comments in the text are skipped rather than rejected. Line info is kept on
                ' each token.
                Dim jsonLoadSettings As New JsonLoadSettings() With {
                    .CommentHandling = CommentHandling.Ignore,
                    .LineInfoHandling = LineInfoHandling.Load
                }
                ' Parse accepts any top-level token, so "[1,2]" defines an array and "5" a scalar.
                ' Malformed text throws JsonReaderException.
                newTree = JToken.Parse(json, jsonLoadSettings)
            End If

            'Define the new tree.
            ctx.JTokens.Define(Me.Node, Me.ID, newTree)
            Return Control.Continue
        End Function

        Private Function GetJSON(ByVal ctx As Context) As String
            If Me.ValueTerm Is Nothing Then Return Me.Value
            Return Me.ValueTerm.GetString(ctx)
        End Function

        Friend NotInheritable Class Factory : Inherits ActionFactory
            Friend Sub New()
                MyBase.New("define-json", 0, 1, 0, 0)
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Internals.Action
                Return New DefineJSON(node)
            End Function
        End Class
    End Class

End Namespace
