' Boolean term that asks the entity context whether an ID names a user. The ID is taken from the
' first sub-term when one exists, otherwise from the node's ID attribute, and the check itself is
' done by EntityContext.IsUser.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Rules.Internals

Namespace Library
	Friend NotInheritable Class IsUser
		Inherits BooleanTerm

#Region " Object Model "

		Private ReadOnly ID As String
		Private ReadOnly IDTerm As Term

		Private Sub New(node As TreeNode)
			MyBase.New(node)

			If node.SubTerms.Count > 0 Then
				IDTerm = node.SubTerms(0)
			Else
				ID = node.GetID()
			End If
		End Sub

#End Region

		Protected Overrides Function GetBooleanValue(ctx As Context) As Boolean?
			Return DirectCast(ctx, EntityContext).IsUser(Node, ID, IDTerm)
		End Function

#Region " Factory "

		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Sub New()
				MyBase.New("is-user", 0, 1)

				RegisterStringTerm("id")
			End Sub

			Public Overrides Function Create(node As TreeNode) As Term
				Return New IsUser(node)
			End Function
		End Class

#End Region

	End Class
End Namespace
