' Removes a named list from the context's list table, using the ID read from the node at
' construction, and returns Continue.
Imports Sydatra.Rules.Internals


Namespace Library

  Friend NotInheritable Class UndefineList
    Inherits ActionBase

    Private ReadOnly ID As String


    Private Sub New(ByVal node As TreeNode)
      MyBase.New(node)

      Me.ID = node.GetID
    End Sub 'New


    Protected Overrides Function Execute(ByVal ctx As Context) As Control
      ' Undefining goes through ctx.Lists with this node, the same table that define-list fills.
      ctx.Lists.Undefine(Me.Node, Me.ID)

      Return Control.Continue
    End Function 'Execute


    Friend NotInheritable Class Factory
      Inherits ActionFactory

      Friend Sub New()
        MyBase.New("undefine-list", 0, 0, 0, 0)
      End Sub 'New

      Public Overloads Overrides Function Create(ByVal node As TreeNode) As Action
        Return New UndefineList(node)
      End Function 'Create

    End Class

  End Class 'UndefineList

End Namespace
