' String rule term that returns the display name of the user who created the file chosen for the
' rule node. When no user matches, it falls back to the stored creator name.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Rules.Internals
Imports LorroZa.Core
Imports LorroZa.Core.Security

Namespace Library

	''' <summary>
	''' This term returns the user who created the file
	''' </summary>
	Friend NotInheritable Class FileCreatedByTerm
        Inherits StringTerm

		Private Sub New(node As TreeNode)
			MyBase.New(node)
		End Sub

		Protected Overrides Function GetStringValue(ctx As Context) As String
			Dim file = DirectCast(ctx, EntityContext).GetFile(MyBase.Node)
			' A missing file or a blank creator gives Nothing.
			If file Is Nothing OrElse String.IsNullOrWhiteSpace(file.CreatedBy) Then Return Nothing
			Dim usr = User.LoadByName(file.CreatedBy)
			If usr Is Nothing Then Return file.CreatedBy
			Return usr.DisplayName
		End Function

		Friend NotInheritable Class Factory
            Inherits TermFactory

			Friend Sub New()
				' No sub-terms are registered, so unlike the entity creator term there is no depth
				' key.
				MyBase.New("file-created-by", 0, 0)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Sydatra.Rules.Internals.Term
				Return New FileCreatedByTerm(node)
			End Function

		End Class

	End Class

End Namespace
