' An action that finds a JSON token through JTokenRef (root plus path), checks that it exists and
' is an array or object, and then runs the nested content through ctx.JTokens.ExecuteUsing with
' that token. The factory calls BeginUsingJSON in BeforeCreate and EndUsingJSON in Create, so each
' call to one needs a matching call to the other.
Imports Newtonsoft.Json.Linq
Imports Sydatra.Rules.Internals

Namespace Library

  Friend NotInheritable Class JsonUsing : Inherits ActionBase

    Private ReadOnly Ref As JTokenRef

    Private Sub New(node As TreeNode)
      MyBase.New(node)
      Ref = New JTokenRef(node, True)
    End Sub

    Protected Overrides Function Execute(ctx As Context) As Control
      Dim root As JToken = Ref.GetRoot(ctx)
      Dim path As String = Ref.GetPath(ctx)
      ' Json.NET's SelectToken returns Nothing when the path matches no token, which the next
      ' check turns into a RuleException.
      Dim target As JToken = root.SelectToken(path)
      If target Is Nothing Then _
        Throw New RuleException(Node, My.Resources.ERR_JSON_PATH_NOT_FOUND, path)
      ' Scalar results such as a string or number are rejected; only arrays and objects can serve
      ' as a container for the nested block.
      If target.Type <> JTokenType.Array AndAlso target.Type <> JTokenType.Object Then _
        Throw New RuleException(Node, My.Resources.ERR_JSON_PATH_NOT_CONTAINER, path)
      Return ConsumeBreak(ctx.JTokens.ExecuteUsing(Node, target))
    End Function

    Friend NotInheritable Class Factory : Inherits ActionFactory
      Friend Sub New()
        MyBase.New("json-using", 0, 2, 1, Integer.MaxValue)
        Me.RegisterStringTerm("id")
        Me.RegisterStringTerm("path")
        Me.OnlyLocalTerms = True
      End Sub

      Public Overrides Sub BeforeCreate(node As TreeNode, e As Xml.Linq.XElement)
        node.Context.BeginUsingJSON()
      End Sub

      Public Overrides Function Create(node As TreeNode) As Action
        node.Context.EndUsingJSON()
        Return New JsonUsing(node)
      End Function

    End Class

  End Class

End Namespace
