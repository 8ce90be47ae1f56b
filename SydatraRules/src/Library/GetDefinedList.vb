' Adds the get-defined-list term, a string term with no sub-terms; on each evaluation its value is
' taken from GetDefined on the context's Lists collection for this node.
Imports Sydatra.Rules.Internals

Namespace Library
	Friend NotInheritable Class GetDefinedList
		Inherits StringTerm

		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Sub New()
				MyBase.New("get-defined-list", 0, 0)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Term
				Return New GetDefinedList(node)
			End Function
		End Class

		Private Sub New(node As TreeNode)
			MyBase.New(node)
		End Sub

		Protected Overrides Function GetStringValue(ctx As Context) As String
			Return ctx.Lists.GetDefined(Node)
		End Function
	End Class
End Namespace
