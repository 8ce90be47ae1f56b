' Adds the has-defined-json term, a boolean term with no sub-terms; on each evaluation its value
' is taken from HasDefined on the context's JTokens collection for this node.
Imports Sydatra.Rules.Internals

Namespace Library
	Friend NotInheritable Class HasDefinedJSON
		Inherits BooleanTerm

		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Sub New()
				MyBase.New("has-defined-json", 0, 0)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Term
				Return New HasDefinedJSON(node)
			End Function
		End Class

		Private Sub New(node As TreeNode)
			MyBase.New(node)
		End Sub

		Protected Overrides Function GetBooleanValue(ctx As Context) As Boolean?
			Return ctx.JTokens.HasDefined(Node)
		End Function
	End Class
End Namespace
