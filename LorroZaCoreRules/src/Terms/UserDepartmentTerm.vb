' Returns the department of a user that the entity context loads from either a literal ID or the
' first sub-term. The term answers to both the user-department and user-dept names.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals

Namespace Terms

	Friend NotInheritable Class UserDepartmentTerm
		Inherits StringTerm

		Private ReadOnly ID As String
		Private ReadOnly IDTerm As Term

		Private Sub New(ByVal node As TreeNode)
			MyBase.New(node)

			If node.SubTerms.Count > 0 Then
				Me.IDTerm = node.SubTerms(0)
			Else
				' Nothing is passed to GetID as the default, so for a node without an ID both ID
				' and IDTerm reach LoadUser unset.
				Me.ID = node.GetID(Nothing)
			End If
		End Sub

		Public Overrides Function GetString(ByVal ctx As Context) As String
			Dim rctx = DirectCast(ctx, EntityContext)
			Dim usr = rctx.LoadUser(Me.Node, Me.ID, Me.IDTerm)

			Return usr.Department
		End Function

		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Sub New()
				MyBase.New({"user-department", "user-dept"}, 0, 1)

				Me.RegisterStringTerm("id")
			End Sub

			Public Overrides Function Create(ByVal node As TreeNode) As Term
				Return New UserDepartmentTerm(node)
			End Function
		End Class

	End Class

End Namespace
