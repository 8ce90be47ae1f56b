' Tests whether a user's permissions on the current entity include every bit of a required mask.
' The mask comes from a term, a permissions attribute or the node's own value.
Imports Sydatra.Data
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Security

Namespace Terms

	Friend NotInheritable Class HasPermissions
		Inherits BooleanTerm

		Private ReadOnly ID As String
		Private ReadOnly IDTerm As Term
		Private ReadOnly Mask As Integer?
		Private ReadOnly MaskTerm As Term

		Private Sub New(ByVal node As TreeNode)
			MyBase.New(node)

			Me.IDTerm = node.GetTerm("id", False)
			Me.MaskTerm = node.GetTerm("permissions", False)

			If Me.IDTerm Is Nothing AndAlso node.HasID() Then
				Me.ID = node.GetID()
			End If

			If Me.MaskTerm Is Nothing Then
				' The node's own value becomes the mask only when there is no permissions
				' attribute. Otherwise the attribute is read, with Nothing as its default.
				If Not node.Contains("permissions") AndAlso node.HasValue() Then
					Me.Mask = node.GetEnumValue(Of EntitySecurity.Permissions)()
				Else
					Me.Mask = node.GetEnum(Of EntitySecurity.Permissions)("permissions", Nothing)
				End If
			End If
		End Sub

		Public Overrides Function GetBoolean(ByVal ctx As Context) As Boolean?
			Dim rctx = DirectCast(ctx, EntityContext)
			Dim entity = rctx.GetEntity(Me.Node, True)

			If entity Is Nothing Then Return Nothing

			Dim usr = rctx.LoadUser(Me.Node, Me.ID, Me.IDTerm)
			Dim requiredMask = Me.GetMask(ctx) And GetPermissionsMask
			Dim userPermissions = entity.ACL.GetPermissions(usr) And GetPermissionsMask

			' Every required bit must be held. Required 5 (101) against held 7 (111) gives 5 And 7
			' = 5, so True; against held 4 (100) it gives 4, so False. A required mask of 0 is
			' always met.
			Return (userPermissions And requiredMask) = requiredMask
		End Function

		Private Function GetMask(ByVal ctx As Context) As Integer
			Return Me.Node.GetPermissions(ctx, Me.Mask, Me.MaskTerm, "Permissions").Value
		End Function

		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Sub New()
				MyBase.New("has-permissions", 0, 2)

				Me.RegisterStringTerm("id")
				Me.RegisterStringTerm("permissions")
			End Sub

			Public Overrides Function Create(ByVal node As TreeNode) As Term
				Return New HasPermissions(node)
			End Function
		End Class

	End Class

End Namespace
