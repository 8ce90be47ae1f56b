' String rule term that returns the name of the folder holding the file chosen for the rule node.
' When the node asks for the old value, it returns the folder the file was in before its folder
' changed.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Rules.Internals
Imports LorroZa.Core

Namespace Library

	Friend NotInheritable Class FileFolderNameTerm
		Inherits StringTerm

		Private ReadOnly OldValue As Boolean

		Private Sub New(node As TreeNode)
			MyBase.New(node)
			OldValue = node.UseOldValue
		End Sub

		Protected Overrides Function GetStringValue(ctx As Context) As String
			Dim file = DirectCast(ctx, EntityContext).GetFile(MyBase.Node)
            If file Is Nothing Then Return Nothing
            ' The old value is used only when the folder actually changed; otherwise the current
            ' folder is returned even with the flag set. A missing previous folder gives Nothing.
            If OldValue AndAlso file.HasFolderChanged Then Return file.PreviousFolder?.Name
            If file.Folder Is Nothing Then Return Nothing
            Return file.Folder.Name
		End Function

		Friend NotInheritable Class Factory
            Inherits TermFactory

			Friend Sub New()
				MyBase.New("file-folder-name", 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Sydatra.Rules.Internals.Term
                Return New FileFolderNameTerm(node)
            End Function


        End Class

	End Class

End Namespace
