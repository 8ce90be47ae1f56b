' Adds an ACE to an entity's ACL with allow and deny permission masks. The identity, allow and
' deny values each come either from a term evaluated on every run or from a value read off the
' node when the rules compile. A missing allow or deny attribute defaults to Permissions.None.
' Both masks are cut down with SetPermissionsMask before they are stored. If GetEntity returns
' Nothing, nothing is added.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Security

Namespace Actions

    Friend NotInheritable Class [SetACE]
        Inherits ActionBase

        Private ReadOnly ID As String
        Private ReadOnly IDTerm As Term
        Private ReadOnly Allow As Integer?
        Private ReadOnly AllowTerm As Term
        Private ReadOnly Deny As Integer?
        Private ReadOnly DenyTerm As Term

        Private Sub New(ByVal node As TreeNode)
            MyBase.New(node)

            Me.IDTerm = node.GetTerm("id", False)
            Me.AllowTerm = node.GetTerm("allow", False)
            Me.DenyTerm = node.GetTerm("deny", False)

            ' The node ID is the fallback only when no id term exists. Without either,
            ' LoadIdentity receives two Nothing values.
            If (Me.IDTerm Is Nothing) AndAlso node.HasID Then
                Me.ID = node.GetID
            End If

            ' Allow stays Nothing whenever AllowTerm exists, so GetPermissions receives exactly
            ' one source. Deny below follows the same pattern.
            If (Me.AllowTerm Is Nothing) Then
                Me.Allow = node.GetEnum(Of EntitySecurity.Permissions)("allow", EntitySecurity.Permissions.None)
            End If

            If (Me.DenyTerm Is Nothing) Then
                Me.Deny = node.GetEnum(Of EntitySecurity.Permissions)("deny", EntitySecurity.Permissions.None)
            End If

        End Sub

        Protected Overrides Function Execute(ByVal ctx As Context) As Internals.Control
            Dim etx = DirectCast(ctx, EntityContext)
            Dim entity = etx.GetEntity(Me.Node, True)
            If (Not entity Is Nothing) Then
                Dim ident = etx.LoadIdentity(Me.Node, Me.ID, Me.IDTerm)

                Dim allowed = Me.GetAllowed(ctx)
                Dim denied = Me.GetDenied(ctx)

                ' Do not let assignment of security be applied to these.
                Const filter As Integer = SetPermissionsMask

                ' Bitwise And clears every bit outside the mask. For example, allowed 1011 with a
                ' mask of 0011 stores 0011, and the same happens to denied.
                entity.ACL.Add(ident, allowed And filter, denied And filter)
            End If
            Return Control.None
        End Function

        Private Function GetAllowed(ByVal ctx As Context) As Integer
            ' GetPermissions resolves either the fixed Allow value or the AllowTerm. Taking .Value
            ' turns its result into a plain Integer.
            Return Me.Node.GetPermissions(ctx, Me.Allow, Me.AllowTerm, "Allow").Value
        End Function

        Private Function GetDenied(ByVal ctx As Context) As Integer
            Return Me.Node.GetPermissions(ctx, Me.Deny, Me.DenyTerm, "Deny").Value
        End Function

        Friend NotInheritable Class Factory
            Inherits ActionFactory

            Friend Sub New()
                MyBase.New("set-ace", 0, 3, 0, 0)

                Me.RegisterStringTerm("id")
                Me.RegisterStringTerm("allow")
                Me.RegisterStringTerm("deny")
            End Sub

            Public Overrides Function Create(ByVal node As TreeNode) As Action
                Return New [SetACE](node)
            End Function

        End Class

    End Class

End Namespace
