' Asks the context's exception store to rethrow, passing this node, then returns Break. The try
' action checks ctx.Exceptions.ReThrow() after running its catch block and rethrows if it returns
' True.
Imports Sydatra.Rules.Internals


Namespace Library

  Friend NotInheritable Class ReThrow
    Inherits ActionBase

    Private Sub New(ByVal node As TreeNode)
      MyBase.New(node)
    End Sub 'New

    Protected Overrides Function Execute(ByVal ctx As Context) As Control
      ctx.Exceptions.ReThrow(Me.Node)

      Return Control.Break
    End Function 'Execute


    Friend NotInheritable Class Factory
      Inherits ActionFactory

      Friend Sub New()
        MyBase.New("rethrow", 0, 0, 0, 0)
      End Sub 'New

      Public Overloads Overrides Function Create(ByVal node As TreeNode) As Action
        Return New ReThrow(node)
      End Function 'Create

    End Class

  End Class 'ReThrow

End Namespace
