' Returns the custom ID of the process key attached to the current entity's process. It picks the
' previous key when the node asks for the old value.
Imports Sydatra.Data
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals

Namespace Terms

	Friend NotInheritable Class KeyTerm
		Inherits StringTerm

		Private ReadOnly OldValue As Boolean

		Private Sub New(ByVal node As TreeNode)
			MyBase.New(node)

			Me.OldValue = node.UseOldValue()
		End Sub

		Public Overrides Function GetString(ByVal ctx As Context) As String
			Dim entity = DirectCast(ctx, EntityContext).GetEntity(Me.Node, True)

			' A missing entity, a missing process or a missing selected key each yields Nothing.
			If entity Is Nothing Then Return Nothing

			Dim process = entity.Process
			If process Is Nothing Then Return Nothing

			Dim key As Processes.ProcessKey
			If Me.OldValue Then
				key = process.PreviousKey
			Else
				key = process.Key
			End If

			If key Is Nothing Then Return Nothing

			Return key.CustomId
		End Function

		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Sub New()
				MyBase.New("proc-key", 0, 0)
			End Sub

			Public Overrides Function Create(ByVal node As TreeNode) As Term
				Return New KeyTerm(node)
			End Function
		End Class

	End Class

End Namespace
