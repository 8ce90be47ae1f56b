' An action that, each time it runs, creates a new empty Map and registers it in the context under
' the node's id. Keys are compared ordinally, and case is ignored when the node sets "ci" or
' "ignore-case".
Imports Sydatra.Rules.Internals

Namespace Library

  Friend NotInheritable Class DefineMap : Inherits ActionBase

    Private ReadOnly ID As String
    Private ReadOnly IgnoreCase As Boolean

    Private Sub New(node As TreeNode)
      MyBase.New(node)
      ID = node.GetID()
      IgnoreCase = node.IgnoreCase()
    End Sub

    Protected Overrides Function Execute(ctx As Context) As Control
      ' A new map is built on every execution, so running the action again registers a fresh empty
      ' map rather than reusing one.
      Dim map As New Map(GetComparer())
      ctx.Maps.Define(Node, ID, map)
      Return Control.Continue
    End Function

    Private Function GetComparer() As StringComparer
      If IgnoreCase Then Return StringComparer.OrdinalIgnoreCase Else Return StringComparer.Ordinal
    End Function

    Friend NotInheritable Class Factory : Inherits ActionFactory

      Friend Sub New()
        MyBase.New("define-map", 0, 0, 0, 0)
      End Sub

      Public Overrides Function Create(node As TreeNode) As Action
        Return New DefineMap(node)
      End Function

    End Class

  End Class

End Namespace
