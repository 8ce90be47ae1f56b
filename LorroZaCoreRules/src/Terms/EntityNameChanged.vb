' Reports whether the current entity's Name differs from its PreviousName. The comparison mode is
' read from the node when the term is built.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals

Namespace Terms

	Friend NotInheritable Class EntityNameChanged
		Inherits BooleanTerm

		Private ReadOnly IgnoreCase As Boolean

		Private Sub New(ByVal node As TreeNode)
			MyBase.New(node)

			Me.IgnoreCase = node.IgnoreCase()
		End Sub

		Public Overrides Function GetBoolean(ByVal ctx As Sydatra.Rules.Context) As Boolean?
			Dim entity = DirectCast(ctx, EntityContext).GetEntity(Me.Node, True)

			If entity Is Nothing Then Return Nothing

			' By default the comparison is ordinal. With ignore-case, "Report" against "report"
			' counts as unchanged and yields False. Two null names compare equal, so the result is
			' also False.
			If Not Me.IgnoreCase Then
				Return Not String.Equals(entity.Name, entity.PreviousName)
			Else
				Return Not String.Equals(entity.Name, entity.PreviousName, StringComparison.OrdinalIgnoreCase)
			End If
		End Function

		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Sub New()
				MyBase.New("ent-name-changed", 0, 0)
			End Sub

			Public Overrides Function Create(ByVal node As TreeNode) As Term
				Return New EntityNameChanged(node)
			End Function
		End Class

	End Class

End Namespace
