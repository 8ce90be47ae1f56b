' Removes the access control entry for an identity from the first target entity's list. The
' identity comes from an "id" term evaluated at run time or, when that term is missing, from the
' node's ID read at build time; LoadIdentity resolves either form. With no target entity the
' action does nothing and continues.
Imports Sydatra.Rules.Internals
Imports LorroZa.Core
Imports LorroZa.Core.Rules.Internals


Namespace Library
  Friend NotInheritable Class RemoveACE
    Inherits Sydatra.Rules.Internals.ActionBase

    Private ReadOnly ID As String
    Private ReadOnly IDTerm As Sydatra.Rules.Internals.Term

    Private Sub New(ByVal node As Sydatra.Rules.Internals.TreeNode)
      MyBase.New(node)

      Me.IDTerm = node.GetTerm("id", False)

      ' The node ID is read only when there is no id term, so the term takes precedence when both
      ' are given.
      If (Me.IDTerm Is Nothing AndAlso node.HasID()) Then Me.ID = node.GetID()
    End Sub

    Protected Overrides Function Execute(ByVal ctx As Sydatra.Rules.Context) As Sydatra.Rules.Internals.Control
      Dim etx As EntityContext = CType(ctx, EntityContext)
      Dim ent As EntityBase = etx.GetTargetEntity(0)

      If Not (ent Is Nothing) Then
        ent.ACL.Remove(etx.LoadIdentity(Me.Node, Me.ID, Me.IDTerm))
      End If

      Return Sydatra.Rules.Internals.Control.Continue
    End Function


    Friend NotInheritable Class Factory
      Inherits Sydatra.Rules.Internals.ActionFactory

      Friend Sub New()
        MyBase.New("remove-ace", 0, 1, 0, 0)

        MyBase.RegisterStringTerm("id")
      End Sub

      Public Overrides Function Create(ByVal node As Sydatra.Rules.Internals.TreeNode) As Sydatra.Rules.Internals.Action
        Return New RemoveACE(node)
      End Function

    End Class

  End Class
End Namespace
