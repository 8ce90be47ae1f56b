' An action that writes a value into a JSON document. JTokenRef supplies the root and path, and an
' optional value term follows the sub-terms that JTokenRef uses. If the path matches an existing
' token, that token is replaced, but only when it is a property value; if the path matches
' nothing, a new property is added to the parent object named by the path. With no value term,
' null is written.
Imports Newtonsoft.Json.Linq
Imports Sydatra.Rules.Internals

Namespace Library

  Friend NotInheritable Class SetProperty : Inherits ActionBase

    Private ReadOnly Ref As JTokenRef
    Private ReadOnly ValueTerm As Term

    Private Sub New(node As TreeNode)
      MyBase.New(node)
      Ref = New JTokenRef(node, True)
      ' Ref.Skip is the number of leading sub-terms JTokenRef uses, so the value term is the first
      ' one after them; without it ValueTerm stays Nothing.
      If node.SubTerms.Count > Ref.Skip Then
        ValueTerm = node.SubTerms(Ref.Skip)
      End If
    End Sub

    Protected Overrides Function Execute(ctx As Context) As Control
      [Set](ctx)
      Return Control.Continue
    End Function

    Private Sub [Set](ctx As Context)
      Dim path As String = Ref.GetPath(ctx)
      Dim root As JToken = Ref.GetRoot(ctx)
      Dim target As JToken = root.SelectToken(path)
      ' The null-conditional gives Nothing when there is no value term, which leads to a null
      ' being written.
      Dim val As Object = ValueTerm?.GetValue(ctx)
      If target Is Nothing Then
        AddProperty(ctx, path, root, val)
      Else
        [Set](ctx, path, target, val)
      End If
    End Sub

    Private Sub AddProperty(ctx As Context, path As String, root As JToken, val As Object)
      Dim name As String = Nothing
      ' GetParent resolves the parent of the path and fills name with the last segment; a parent
      ' that is not an object, such as an array, is rejected.
      Dim parent As JObject = TryCast(Ref.GetParent(root, path, name), JObject)
      If parent Is Nothing Then _
        Throw New RuleException(Node, My.Resources.ERR_JSON_PATH_NOT_OBJECT, path)
      If val IsNot Nothing Then
        ' JToken.FromObject turns the CLR value into a token, so a Decimal becomes a JSON number
        ' and a String becomes a JSON string.
        parent.Add(name, JToken.FromObject(val))
      Else
        parent.Add(name, Nothing)
      End If
    End Sub

    Private Sub [Set](ctx As Context, path As String, target As JToken, val As Object)
      ' Tokens whose parent is not a property, such as array elements, cannot be replaced here.
      If target.Parent?.Type <> JTokenType.Property Then _
        Throw New RuleException(Node, My.Resources.ERR_JSON_PATH_NOT_PROPERTY, path)
      If val IsNot Nothing Then
        target.Replace(JToken.FromObject(val))
      Else
        target.Replace(Nothing)
      End If
    End Sub

    Friend NotInheritable Class Factory : Inherits ActionFactory
      Friend Sub New()
        ' "json-set" is registered as a second keyword for the same action.
        MyBase.New("json-set-property", {"json-set"}, 0, 3, 0, 0)
        Me.RegisterStringTerm("id", 0, 1)
        Me.RegisterStringTerm("path", 0, 1)
      End Sub

      Public Overrides Function Create(node As TreeNode) As Action
        Return New SetProperty(node)
      End Function

    End Class

  End Class

End Namespace
