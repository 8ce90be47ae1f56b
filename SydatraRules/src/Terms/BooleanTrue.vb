' A constant term registered under the name "true". GetBoolean returns True whatever the context,
' and the nested Factory creates one per tree node.
Imports Sydatra.Rules.Internals

Namespace Terms
	Friend NotInheritable Class BooleanTrue
		Inherits BooleanTerm
		Private Sub New(ByVal node As TreeNode)
			MyBase.New(node)
		End Sub
		Public Overrides Function GetBoolean(ByVal ctx As Context) As Boolean?
			Return True
		End Function
		Friend NotInheritable Class Factory
			Inherits TermFactory
			Friend Sub New()
				MyBase.New("true", 0, 0)
			End Sub
			Public Overrides Function Create(ByVal node As TreeNode) As Term
				Return New BooleanTrue(node)
			End Function
		End Class
	End Class
End Namespace
