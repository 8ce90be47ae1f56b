' Integer rule term that returns the id of the file chosen for the rule node, read through the
' entity context.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Rules.Internals
Imports LorroZa.Core

Namespace Library

    ''' <summary>
    ''' Returns the File ID
    ''' </summary>
    Friend NotInheritable Class FileIDTerm
		Inherits IntegerTerm

		Private Sub New(node As TreeNode)
			MyBase.New(node)
		End Sub

		Protected Overrides Function GetIntegerValue(ctx As Context) As Integer?
            Dim file = DirectCast(ctx, EntityContext).GetFile(MyBase.Node)
            ' Returns Nothing, not a default id, when the context has no file.
            If file Is Nothing Then Return Nothing
            Return file.Id
		End Function

		Friend NotInheritable Class Factory
            Inherits TermFactory

			Friend Sub New()
				MyBase.New("file-id", 0, 0)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Sydatra.Rules.Internals.Term
				Return New FileIDTerm(node)
			End Function

		End Class


	End Class

End Namespace
