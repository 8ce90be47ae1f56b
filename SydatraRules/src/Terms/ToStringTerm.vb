' Exposes one sub-term as a string term by passing both string retrieval and the has-value check
' straight to it; a nested factory, registered under two names, builds it from a tree node.
Imports Sydatra.Rules.Internals

Namespace Terms
	Friend NotInheritable Class ToStringTerm
		Inherits StringTerm

		Private ReadOnly Target As Term

		Private Sub New(node As TreeNode)
			MyBase.New(node)
			' Only the first sub-term is kept, so the node must have at least one.
			Target = node.SubTerms(0)
		End Sub

#Region "Getters"

		Public Overrides Function GetString(ctx As Context) As String
			Return Target.GetString(ctx)
		End Function

		Public Overrides Function HasValue(ctx As Context) As Boolean
			Return Target.HasValue(ctx)
		End Function

#End Region

		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Sub New()
				MyBase.New({"cstr", "to-string"}, 1, 1)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Term
				Return New ToStringTerm(node)
			End Function
		End Class
	End Class
End Namespace
