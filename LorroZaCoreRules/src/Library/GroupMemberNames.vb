' String term that lists the display names of a group's active members, joined by ", ". The group
' comes from the first sub-term if there is one, otherwise from the node's ID, and is loaded
' through the entity context.
Imports System.Collections.Generic
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Rules.Internals
Imports LorroZa.Core.Security

Namespace Library
	Friend NotInheritable Class GroupMemberNames
		Inherits StringTerm

#Region " Object Model "

		Private ReadOnly ID As String
		Private ReadOnly IDTerm As Term

		Private Sub New(node As TreeNode)
			MyBase.New(node)

			' Whatever sub-term comes first is used as the group ID term; its name is not checked.
			If node.SubTerms.Count > 0 Then
				IDTerm = node.SubTerms(0)
			Else
				ID = node.GetID()
			End If
		End Sub

#End Region

		Protected Overrides Function GetStringValue(ctx As Context) As String
			Dim group = DirectCast(ctx, EntityContext).LoadGroup(Node, ID, IDTerm)

			Dim active As New List(Of String)
			For Each member As User In group
				' Inactive members are skipped, so a group with no active members yields an empty
				' string, not Nothing.
				If member.IsActive Then
					active.Add(member.DisplayName)
				End If
			Next

			Return String.Join(", ", active)
		End Function

#Region " Factory "

		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Sub New()
				MyBase.New("group-names", New String() {"group-member-names"}, 0, 1)

				RegisterStringTerm("id")
			End Sub

			Public Overrides Function Create(node As TreeNode) As Term
				Return New GroupMemberNames(node)
			End Function
		End Class

#End Region

	End Class
End Namespace
