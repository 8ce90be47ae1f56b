' Returns, as text, the permissions a user holds on the current entity. The user is identified by
' a literal id or by an id term on the node.
Imports Sydatra.Data
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Security

Namespace Terms

	Friend NotInheritable Class GetPermissions
		Inherits StringTerm

		Private ReadOnly ID As String
		Private ReadOnly IDTerm As Term

		Private Sub New(ByVal node As TreeNode)
			MyBase.New(node)

			Me.IDTerm = node.GetTerm("id", False)

			If Me.IDTerm Is Nothing AndAlso node.HasID() Then
				Me.ID = node.GetID()
			End If
		End Sub

		Public Overrides Function GetString(ByVal ctx As Context) As String
			Dim rctx = DirectCast(ctx, EntityContext)
			Dim entity = rctx.GetEntity(Me.Node, True)

			If entity Is Nothing Then Return Nothing

			Dim usr = rctx.LoadUser(Me.Node, Me.ID, Me.IDTerm)
			' Only the bits inside GetPermissionsMask are kept before the value is cast to
			' EntitySecurity.Permissions and turned into text with ToString.
			Dim perms = entity.ACL.GetPermissions(usr) And GetPermissionsMask

			Return CType(perms, EntitySecurity.Permissions).ToString()
		End Function

		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Sub New()
				MyBase.New("get-permissions", 0, 1)

				Me.RegisterStringTerm("id")
			End Sub

			Public Overrides Function Create(ByVal node As TreeNode) As Term
				Return New GetPermissions(node)
			End Function
		End Class

	End Class

End Namespace
