' Date rule term that returns the creation date of the file chosen for the rule node through the
' entity context. It can be built only through its nested factory.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Rules.Internals
Imports LorroZa.Core

Namespace Library

	Friend NotInheritable Class FileCreatedDateTerm
		Inherits DateTerm

		Private Sub New(node As TreeNode)
			MyBase.New(node)
		End Sub

		Protected Overrides Function GetDateValue(ctx As Context) As Date?
			Dim file = DirectCast(ctx, EntityContext).GetFile(MyBase.Node)
			' No file gives an empty date.
			If file Is Nothing Then Return Nothing
			Return file.CreatedDate
		End Function

		Friend NotInheritable Class Factory
            Inherits TermFactory

			Friend Sub New()
				MyBase.New("file-created-date", 0, 0)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Sydatra.Rules.Internals.Term
				Return New FileCreatedDateTerm(node)
			End Function

		End Class


	End Class

End Namespace
