Imports Sydatra.Rules.Internals

Namespace Terms
	Friend NotInheritable Class NullConstant
		Inherits StringTerm
		Friend Sub New(ByVal node As TreeNode)
			MyBase.New(node)
		End Sub
		''' <summary>
		''' Ignores the context and always returns Nothing, so anything reading this term's string
		''' gets a null reference rather than an empty string.
		''' </summary>
		Public Overrides Function GetString(ByVal ctx As Context) As String
			Return Nothing
		End Function
		Friend NotInheritable Class Factory
			Inherits TermFactory
			Friend Sub New()
				MyBase.New("null", 0, 0)
			End Sub
			''' <summary>
			''' Each call wraps the given node in a new NullConstant instance.
			''' </summary>
			Public Overrides Function Create(ByVal node As TreeNode) As Term
				Return New NullConstant(node)
			End Function
		End Class
	End Class
End Namespace
