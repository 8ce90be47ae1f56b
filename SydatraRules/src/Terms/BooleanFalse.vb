' A constant term registered under the name "false". Its GetBoolean returns False for every
' context, and its nested Factory builds one instance per tree node.
Imports Sydatra.Rules.Internals

Namespace Terms
	Friend NotInheritable Class BooleanFalse
		Inherits BooleanTerm
		Private Sub New(ByVal node As TreeNode)
			MyBase.New(node)
		End Sub
		Public Overrides Function GetBoolean(ByVal ctx As Context) As Boolean?
			Return False
		End Function
		Friend NotInheritable Class Factory
			Inherits TermFactory
			Friend Sub New()
				MyBase.New("false", 0, 0)
			End Sub
			Public Overrides Function Create(ByVal node As TreeNode) As Term
				Return New BooleanFalse(node)
			End Function
		End Class
	End Class
End Namespace
