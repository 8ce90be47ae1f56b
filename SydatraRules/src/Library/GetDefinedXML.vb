' Adds the get-defined-xml term, a string term with no sub-terms; on each evaluation its value is
' taken from GetDefined on the context's XElements collection for this node.
Imports Sydatra.Rules.Internals

Namespace Library
	Friend NotInheritable Class GetDefinedXML
		Inherits StringTerm

		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Sub New()
				MyBase.New("get-defined-xml", 0, 0)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Term
				Return New GetDefinedXML(node)
			End Function
		End Class

		Private Sub New(node As TreeNode)
			MyBase.New(node)
		End Sub

		Protected Overrides Function GetStringValue(ctx As Context) As String
			Return ctx.XElements.GetDefined(Node)
		End Function
	End Class
End Namespace
