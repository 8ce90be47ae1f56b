' Removes a named JSON token definition from the context. The ID is read once from the node at
' construction, and each execution undefines it and returns Continue.
Imports Sydatra.Rules.Internals


Namespace Library

  Friend NotInheritable Class UndefineJSON
    Inherits ActionBase

    Private ReadOnly ID As String


    Private Sub New(ByVal node As TreeNode)
      MyBase.New(node)

      Me.ID = node.GetID
    End Sub 'New


    Protected Overrides Function Execute(ByVal ctx As Context) As Control
      ctx.JTokens.Undefine(Me.Node, Me.ID)

      Return Control.Continue
    End Function 'Execute


    Friend NotInheritable Class Factory
      Inherits ActionFactory

      Friend Sub New()
        MyBase.New("undefine-json", 0, 0, 0, 0)
      End Sub 'New

      Public Overloads Overrides Function Create(ByVal node As TreeNode) As Action
        Return New UndefineJSON(node)
      End Function 'Create

    End Class

  End Class 'UndefineJSON

End Namespace
