' Adds an access control entry with allow and deny masks for an identity on the first target
' entity. Identity, allow and deny each take either a fixed value read from the node at build time
' or a term evaluated at run time. A term takes precedence, because the fixed value is read only
' when its term is missing. Execute resolves the identity with LoadIdentity, computes both masks
' through GetPermissions, limits them to SetPermissionsMask and passes them to ACL.Add.
Imports Sydatra.Rules.Internals
Imports LorroZa.Core
Imports LorroZa.Core.Rules.Internals

Namespace Library
  Friend NotInheritable Class SetACE
    Inherits Sydatra.Rules.Internals.ActionBase

    Private ReadOnly ID As String
    Private ReadOnly IDTerm As Sydatra.Rules.Internals.Term
    Private ReadOnly Allow As Integer?
    Private ReadOnly AllowTerm As Sydatra.Rules.Internals.Term
    Private ReadOnly Deny As Integer?
    Private ReadOnly DenyTerm As Sydatra.Rules.Internals.Term

    Private Sub New(ByVal node As Sydatra.Rules.Internals.TreeNode)
      MyBase.New(node)

      Me.IDTerm = node.GetTerm("id", False)
      Me.AllowTerm = node.GetTerm("allow", False)
      Me.DenyTerm = node.GetTerm("deny", False)

      If (Me.IDTerm Is Nothing AndAlso node.HasID()) Then Me.ID = node.GetID()

      ' Without an allow term, a missing "allow" attribute becomes Permissions.None. The enum is
      ' stored as an Integer so GetPermissions receives a plain number; deny follows the same
      ' rule.
      If (Me.AllowTerm Is Nothing) Then Me.Allow = CInt(node.GetEnum(Of EntitySecurity.Permissions)("allow", EntitySecurity.Permissions.None))
      If (Me.DenyTerm Is Nothing) Then Me.Deny = CInt(node.GetEnum(Of EntitySecurity.Permissions)("deny", EntitySecurity.Permissions.None))
    End Sub

    Protected Overrides Function Execute(ByVal ctx As Sydatra.Rules.Context) As Sydatra.Rules.Internals.Control
      Dim etx As EntityContext = CType(ctx, EntityContext)
      Dim ent As EntityBase = etx.GetTargetEntity(0)

      ' With no target entity, no identity is loaded and no term is evaluated; the action just
      ' continues.
      If Not (ent Is Nothing) Then
        Dim identity As Security.Identity = etx.LoadIdentity(Me.Node, Me.ID, Me.IDTerm)

        ' Both sides are masked with SetPermissionsMask after evaluation, so a term value can't
        ' set bits outside that mask.
        Dim allow As Integer = (Me.GetAllowed(ctx) And SetPermissionsMask)
        Dim deny As Integer = (Me.GetDenied(ctx) And SetPermissionsMask)

        ent.ACL.Add(identity, allow, deny)
      End If

      Return Sydatra.Rules.Internals.Control.Continue
    End Function

    Private Function GetAllowed(ByVal ctx As Sydatra.Rules.Context) As Integer
      ' Reading .Value on the returned nullable means a GetPermissions result of Nothing throws
      ' InvalidOperationException here.
      Return Me.Node.GetPermissions(ctx, Me.Allow, Me.AllowTerm, "Allow").Value
    End Function

    Private Function GetDenied(ByVal ctx As Sydatra.Rules.Context) As Integer
      Return Me.Node.GetPermissions(ctx, Me.Deny, Me.DenyTerm, "Deny").Value
    End Function

    Friend NotInheritable Class Factory
      Inherits Sydatra.Rules.Internals.ActionFactory

      Friend Sub New()
        MyBase.New("set-ace", 0, 3, 0, 0)

        MyBase.RegisterStringTerm("id")
        MyBase.RegisterStringTerm("allow")
        MyBase.RegisterStringTerm("deny")
      End Sub

      Public Overrides Function Create(ByVal node As Sydatra.Rules.Internals.TreeNode) As Sydatra.Rules.Internals.Action
        Return New SetACE(node)
      End Function

    End Class

  End Class
End Namespace
