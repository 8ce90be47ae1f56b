' Boolean term that checks whether a user holds every requested permission bit on the context's
' first target entity. The user comes through LoadUser from a fixed id, an id sub-term, or
' neither. The requested mask comes through GetPermissions from a value fixed at construction or
' from a permissions sub-term.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Files
Imports LorroZa.Core.Rules.Internals
Imports LorroZa.Core.Security
Imports System
Imports TreeNode = Sydatra.Rules.Internals.TreeNode

Namespace Library
Friend NotInheritable Class HasPermissions
  Inherits BooleanTerm

  Private ReadOnly ID As String
  Private ReadOnly IDTerm As Term
  Private ReadOnly Mask As Integer?
  Private ReadOnly MaskTerm As Term

  Private Sub New(node As TreeNode)
    MyBase.New(node)
    IDTerm = node.GetTerm("id", False)
    MaskTerm = node.GetTerm("permissions", False)
    ' A fixed id is kept only when there is no id sub-term.
    If IDTerm Is Nothing AndAlso node.HasID() Then _
          ID = node.GetID()
    If MaskTerm Is Nothing Then
      ' Without a permissions sub-term, the node's own value is parsed as the enum, unless a
      ' "permissions" attribute is present; in that case the attribute is used.
      If (node.Contains("permissions") = False) AndAlso node.HasValue() Then
        Mask = CInt(node.GetEnumValue(Of EntitySecurity.Permissions)())
      Else
        Mask = CInt(node.GetEnum(Of EntitySecurity.Permissions)("permissions", Nothing))
      End If
    End If
  End Sub

  Protected Overrides Function GetBooleanValue(ctx As Context) As Boolean?
    Dim ectx As EntityContext = CType(ctx, EntityContext)
    Dim ent As EntityBase = ectx.GetTargetEntity(0)
    ' No target entity gives Nothing rather than False.
    If ent Is Nothing Then Return Nothing

    Dim usr As User = ectx.LoadUser(Node, ID, IDTerm)
    ' Both masks are cut to GetPermissionsMask before the subset test. A request of 0101 against
    ' held 0111 gives True; against held 0100 the AND is 0100, which differs from 0101, so False.
    Dim reqMask As Integer = (GetMask(ctx) And GetPermissionsMask)
    Dim permissions As Integer = (ent.ACL.GetPermissions(usr) And GetPermissionsMask)
    Return ((permissions And reqMask) = reqMask)
  End Function

  Private Function GetMask(ctx As Context) As Integer
    Return Node.GetPermissions(ctx, Mask, MaskTerm, "Permissions").Value
  End Function

  Friend NotInheritable Class Factory
    Inherits TermFactory

    Friend Sub New()
      MyBase.New("has-permissions", 0, 2)
      RegisterStringTerm("id")
      RegisterStringTerm("permissions")
    End Sub

    Public Overrides Function Create(node As TreeNode) As Term
      Return New HasPermissions(node)
    End Function
  End Class
End Class
End Namespace
