' Adds the get-defined-func term, a string term with no sub-terms; on each evaluation its value is
' taken from GetDefined on the context's Functions collection for this node.
Imports Sydatra.Rules.Internals

Namespace Library
	Friend NotInheritable Class GetDefinedFunc
		Inherits StringTerm

		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Sub New()
				MyBase.New("get-defined-func", 0, 0)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Term
				Return New GetDefinedFunc(node)
			End Function
		End Class

		Private Sub New(node As TreeNode)
			MyBase.New(node)
		End Sub

		Protected Overrides Function GetStringValue(ctx As Context) As String
			Return ctx.Functions.GetDefined(Node)
		End Function
	End Class
End Namespace
