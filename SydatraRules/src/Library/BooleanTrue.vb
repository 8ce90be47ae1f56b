Imports Sydatra.Rules.Internals

Namespace Library
	Friend NotInheritable Class BooleanTrue
		Inherits BooleanTerm

		''' <summary>
		''' Nested so it can reach the private constructor; Create builds a new term on each call
		''' from the given tree node.
		''' </summary>
		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Sub New()
				MyBase.New("true", 0, 0)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Term
				Return New BooleanTrue(node)
			End Function
		End Class

		''' <summary>
		''' Private, so every instance comes from Factory.Create.
		''' </summary>
		Private Sub New(node As TreeNode)
			MyBase.New(node)
		End Sub

		''' <summary>
		''' Constant true, independent of context and never null.
		''' </summary>
		Protected Overrides Function GetBooleanValue(ctx As Context) As Boolean?
			Return True
		End Function
	End Class
End Namespace
