' String term that gives the permissions a user holds on the context's first target entity, as the
' text of a permission flag value. The user comes from an "id" sub-term, or else from the node's
' ID attribute, and is resolved through the entity context.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Rules.Internals
Imports LorroZa.Core.Security

Namespace Library
	Friend NotInheritable Class GetPermissions
		Inherits StringTerm

#Region " Object Model "

		Private ReadOnly ID As String
		Private ReadOnly IDTerm As Term

		Private Sub New(node As TreeNode)
			MyBase.New(node)

			' The "id" sub-term takes precedence. The literal ID is read only when there is no
			' such term, so at most one of the two fields is set.
			IDTerm = node.GetTerm("id", False)

			If IDTerm Is Nothing AndAlso node.HasID() Then
				ID = node.GetID()
			End If
		End Sub

#End Region

		Protected Overrides Function GetStringValue(ctx As Context) As String
			Dim entity = DirectCast(ctx, EntityContext).GetTargetEntity(0)
			' With no target entity the term has no value, and no user lookup is attempted.
			If entity Is Nothing Then
				Return Nothing
			End If

			Dim user = DirectCast(ctx, EntityContext).LoadUser(Node, ID, IDTerm)

			'Only return "standard" permission flags
			Return CType(entity.ACL.GetPermissions(user) And GetPermissionsMask, EntitySecurity.Permissions).ToString()
		End Function

#Region " Factory "

		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Sub New()
				MyBase.New("get-permissions", 0, 1)

				RegisterStringTerm("id")
			End Sub

			Public Overrides Function Create(node As TreeNode) As Term
				Return New GetPermissions(node)
			End Function
		End Class

#End Region

	End Class
End Namespace
