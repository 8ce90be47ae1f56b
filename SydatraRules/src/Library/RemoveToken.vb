' Deletes the JSON token selected through an id and a path from its container, and does nothing
' when no token is selected.
Imports Sydatra.Rules.Internals

Imports Newtonsoft.Json.Linq


Namespace Library

  Friend NotInheritable Class RemoveToken
    Inherits ActionBase

    Private ReadOnly Ref As JTokenRef

    Private Sub New(ByVal node As TreeNode)
      MyBase.New(node)

      Me.Ref = New JTokenRef(node, True)
    End Sub 'New


    Protected Overrides Function Execute(ByVal ctx As Context) As Control
      Dim parent As JToken = Me.Ref.SelectToken(ctx)

      If parent IsNot Nothing Then Me.Remove(parent)

      Return Control.Continue
    End Function  'Execute

    Private Sub Remove(ByVal token As JToken)
      'Example Path: {} | []
      Dim table As JObject = TryCast(token, JObject)

      If table IsNot Nothing Then
        'Table Example Path: Path.To.Table
        'Table Array Example Path: Path.To.Table[]
        If TypeOf table.Parent Is JArray Then
          DirectCast(table.Parent, JArray).Remove(table)
        Else
          ' An object held as a property value has a JProperty parent, so removing the parent
          ' deletes the whole name and value pair from the enclosing object.
          table.Parent.Remove()
        End If

      ElseIf TypeOf token Is JArray OrElse TypeOf token Is JValue Then
        'JValue Example Path: Path.To.JValue.Name
        'Array Example Path: Path.To.Array
        If TypeOf token.Parent Is JArray Then
          DirectCast(token.Parent, JArray).Remove(token)
        Else
          ' Arrays and plain values are handled the same way: inside an array the item is taken
          ' out of the array, and otherwise its JProperty is removed. Other token kinds fall
          ' through and nothing is removed.
          token.Parent.Remove()
        End If
      End If
    End Sub 'Remove


    Friend NotInheritable Class Factory
      Inherits ActionFactory

      Friend Sub New()
        MyBase.New("json-remove", 0, 2, 0, 0)

        Me.RegisterStringTerm("id")
        Me.RegisterStringTerm("path")

        Me.OnlyLocalTerms = True
      End Sub 'New

      Public Overrides Function Create(ByVal node As TreeNode) As Action
        Return New RemoveToken(node)
      End Function 'Create

    End Class

  End Class 'RemoveToken

End Namespace
