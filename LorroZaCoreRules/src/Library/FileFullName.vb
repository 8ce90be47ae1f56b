' String rule term that returns the stored full file name of the file chosen for the rule node. It
' returns Nothing when the entity context finds no file, and it registers no sub-terms.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Rules.Internals
Imports LorroZa.Core

Namespace Library

	Friend NotInheritable Class FileFullName
		Inherits StringTerm

		Private Sub New(node As TreeNode)
			MyBase.New(node)
		End Sub

		Protected Overrides Function GetStringValue(ctx As Context) As String
            Dim file = DirectCast(ctx, EntityContext).GetFile(MyBase.Node)
            If file Is Nothing Then Return Nothing
            Return file.FileName
		End Function

		Friend NotInheritable Class Factory
            Inherits TermFactory

			Friend Sub New()
				MyBase.New("file-full-name", 0, 0)
            End Sub

            Public Overrides Function Create(node As TreeNode) As Sydatra.Rules.Internals.Term
                Return New FileFullName(node)
            End Function


        End Class

	End Class

End Namespace
