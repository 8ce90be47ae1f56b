' String term that returns the title of a user loaded through the entity context. The ID comes
' from the first sub-term if present, or else from the node's ID attribute with Nothing as its
' default. In that case LoadUser decides which user is meant.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Rules.Internals
Imports LorroZa.Core.Security

Namespace Library
	Friend NotInheritable Class UserTitleTerm
		Inherits StringTerm

#Region " Object Model "

		Private ReadOnly ID As String
		Private ReadOnly IDTerm As Term

		Private Sub New(node As TreeNode)
			MyBase.New(node)

			If node.SubTerms.Count > 0 Then
				IDTerm = node.SubTerms(0)
			Else
				ID = node.GetID(Nothing)
			End If
		End Sub

#End Region

		Protected Overrides Function GetStringValue(ctx As Context) As String
			Return DirectCast(ctx, EntityContext).LoadUser(Node, ID, IDTerm).Title
		End Function

#Region " Factory "

		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Sub New()
				MyBase.New("user-title", 0, 1)

				RegisterStringTerm("id")
			End Sub

			Public Overrides Function Create(node As TreeNode) As Term
				Return New UserTitleTerm(node)
			End Function
		End Class

#End Region

	End Class
End Namespace
