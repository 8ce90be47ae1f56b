' Boolean term that reads the entity context's validation-error state at the moment it is
' evaluated, so its result depends on what ran before it. It takes no sub-terms.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals

Namespace Library
	Friend NotInheritable Class HasValidationErrors
		Inherits BooleanTerm

#Region " Object Model "

		Private Sub New(node As TreeNode)
			MyBase.New(node)
		End Sub

#End Region

		Protected Overrides Function GetBooleanValue(ctx As Context) As Boolean?
			Return DirectCast(ctx, EntityContext).HasValidationErrors
		End Function

#Region " Factory "

		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Sub New()
				MyBase.New("has-validation-errors", 0, 0)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Term
				Return New HasValidationErrors(node)
			End Function
		End Class

#End Region
	End Class
End Namespace
