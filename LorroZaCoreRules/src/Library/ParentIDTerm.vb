' Integer rule term that returns the parent id of target entity 0. With the old-value flag, it
' returns the parent id the entity had before a change.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Rules.Internals
Imports LorroZa.Core

Namespace Library

	Friend NotInheritable Class ParentIDTerm
		Inherits IntegerTerm

		Private ReadOnly OldValue As Boolean

		Private Sub New(node As TreeNode)
			MyBase.New(node)
			OldValue = node.UseOldValue
		End Sub

		Protected Overrides Function GetIntegerValue(ctx As Context) As Integer?
			Dim entity As EntityBase = DirectCast(ctx, EntityContext).GetTargetEntity(0)
			If entity Is Nothing Then Return Nothing
			' The previous id is used only if the parent changed. Example: moved from 5 to 8 gives
			' 5 with the flag and 8 without; an entity that stayed under 5 gives 5 either way.
			If OldValue AndAlso entity.HasParentChanged Then
				Return entity.PreviousParentID
			ElseIf Not entity.HasParent Then
				Return Nothing
			Else
				Return entity.GetParentID.Value
			End If
		End Function

		Friend NotInheritable Class Factory
            Inherits TermFactory

			Friend Sub New()
				MyBase.New("parent-id", 0, 0)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Sydatra.Rules.Internals.Term
				Return New ParentIDTerm(node)
			End Function

		End Class


	End Class

End Namespace
