' An action that removes every entry from the map found through ctx.Maps.GetMap, using either a
' fixed id or an id term, and then lets execution continue.
Imports Sydatra.Rules.Internals

Namespace Library

  Friend NotInheritable Class MapClear : Inherits ActionBase

    Private ReadOnly ID As String
    Private ReadOnly IDTerm As Term

    Private Sub New(node As TreeNode)
      MyBase.New(node)
      IDTerm = node.GetTerm("id", False)
      ' When an id term is given, it is evaluated at run time and ID stays Nothing; otherwise the
      ' fixed id is read once here.
      If IDTerm Is Nothing Then ID = node.GetID()
    End Sub

    Protected Overrides Function Execute(ctx As Context) As Control
      ctx.Maps.GetMap(Node, ID, IDTerm).Clear()
      Return Control.Continue
    End Function

    Friend NotInheritable Class Factory : Inherits ActionFactory

      Friend Sub New()
        MyBase.New("map-clear", 0, 1, 0, 0)
        Me.RegisterStringTerm("id")
        Me.OnlyLocalTerms = True
      End Sub

      Public Overrides Function Create(node As TreeNode) As Action
        Return New MapClear(node)
      End Function

    End Class

  End Class

End Namespace
