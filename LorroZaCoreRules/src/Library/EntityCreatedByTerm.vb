' Rule term that returns the display name of the user who created the entity chosen for the rule
' node. Evaluation finds the entity through the entity context and then looks up the creator by
' name. Instances are built only through the nested factory, because the constructor is private.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Security
Imports LorroZa.Core.Rules.Internals

Namespace Library

    ''' <summary>
    ''' This term returns the user who created the entity
    ''' </summary>
    Friend NotInheritable Class EntityCreatedByTerm
		Inherits StringTerm

		Private Sub New(node As TreeNode)
			MyBase.New(node)
		End Sub

		Protected Overrides Function GetStringValue(ctx As Context) As String
			Dim entity = DirectCast(ctx, EntityContext).GetEntity(MyBase.Node)
			' A missing entity or a blank creator gives Nothing rather than an empty string.
			If entity Is Nothing OrElse String.IsNullOrWhiteSpace(entity.CreatedBy) Then Return Nothing
			Dim usr = User.LoadByName(entity.CreatedBy)
			' When the lookup finds no user, the raw stored creator name is returned, so the term
			' still yields a value.
			If usr Is Nothing Then Return entity.CreatedBy
			Return usr.DisplayName
		End Function

		Friend NotInheritable Class Factory
            Inherits TermFactory

			Friend Sub New()
				MyBase.New("ent-created-by", 0, 1)
				RegisterStringTerm("depth")
                OnlyLocalTerms = True
			End Sub

			Public Overrides Function Create(node As TreeNode) As Sydatra.Rules.Internals.Term
				Return New EntityCreatedByTerm(node)
			End Function

		End Class

	End Class

End Namespace
