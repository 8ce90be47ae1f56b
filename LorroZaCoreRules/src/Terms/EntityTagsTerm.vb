' Returns the current entity's tags as one string joined by a separator taken from the node, or
' Nothing when there is no entity.
Imports Sydatra.Rules.Internals

Namespace Terms

	Friend NotInheritable Class EntityTagsTerm
		Inherits StringTerm

		Private ReadOnly Separator As String

		Private Sub New(ByVal node As TreeNode)
			MyBase.New(node)

			' The comma applies only when the node gives no separator of its own.
			Me.Separator = node.GetSeparator(",")
		End Sub

		Public Overrides Function GetString(ByVal ctx As Sydatra.Rules.Context) As String
			Dim entity = DirectCast(ctx, EntityContext).GetEntity(Me.Node, True)

			If entity Is Nothing Then Return Nothing

			Return entity.GetTags().Join(Me.Separator)
		End Function

		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Sub New()
				MyBase.New("ent-tags", 0, 0)
			End Sub

			Public Overrides Function Create(ByVal node As TreeNode) As Term
				Return New EntityTagsTerm(node)
			End Function
		End Class

	End Class

End Namespace
