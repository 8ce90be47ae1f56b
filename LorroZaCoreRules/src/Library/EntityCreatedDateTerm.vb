' Rule term that returns the creation date of the entity chosen for the rule node, read through
' the entity context. The private constructor leaves the nested factory as the only way to build
' it.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Rules.Internals

Namespace Library

    ''' <summary>
    ''' This term returns the date that the entity was created.
    ''' </summary>
    Friend NotInheritable Class EntityCreatedDateTerm
		Inherits DateTerm

		Private Sub New(node As TreeNode)
			MyBase.New(node)
		End Sub

		Protected Overrides Function GetDateValue(ctx As Context) As Date?
			Dim entity = DirectCast(ctx, EntityContext).GetEntity(MyBase.Node)
			' No entity gives an empty date rather than an error.
			If entity Is Nothing Then Return Nothing
			Return entity.CreatedDate
		End Function

		Friend NotInheritable Class Factory
            Inherits TermFactory

			Friend Sub New()
				MyBase.New("ent-created-date", 0, 1)
				RegisterStringTerm("depth")
                OnlyLocalTerms = True
			End Sub

			Public Overrides Function Create(node As TreeNode) As Sydatra.Rules.Internals.Term
				Return New EntityCreatedDateTerm(node)
			End Function

		End Class

	End Class

End Namespace
