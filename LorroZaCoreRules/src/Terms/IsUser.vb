' Asks the entity context whether an identity is a user. It passes either a literal ID or an ID
' term, and the context decides which one to resolve.
Imports Sydatra.Data
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals

Namespace Terms

	Friend NotInheritable Class IsUser
		Inherits BooleanTerm

		Private ReadOnly ID As String
		Private ReadOnly IDTerm As Term

		Private Sub New(ByVal node As TreeNode)
			MyBase.New(node)

			' The first sub-term, when there is one, supplies the ID at evaluation time, and the
			' literal ID is left unset.
			If node.SubTerms.Count > 0 Then
				Me.IDTerm = node.SubTerms(0)
			Else
				Me.ID = node.GetID()
			End If
		End Sub

		Public Overrides Function GetBoolean(ByVal ctx As Context) As Boolean?
			Dim rctx = DirectCast(ctx, EntityContext)

			Return rctx.IsUser(Me.Node, Me.ID, Me.IDTerm)
		End Function

		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Sub New()
				MyBase.New({"is-user"}, 0, 1)

				Me.RegisterStringTerm("id")
			End Sub

			Public Overrides Function Create(ByVal node As TreeNode) As Term
				Return New IsUser(node)
			End Function
		End Class

	End Class

End Namespace
