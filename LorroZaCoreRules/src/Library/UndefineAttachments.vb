Imports Sydatra.Rules
Imports Sydatra.Rules.Internals

Imports LorroZa.Core
Imports LorroZa.Core.Notifications

Namespace Library

	''' <summary>
	''' Counterpart of define-attachments: removes the attachment set registered under the node's
	''' ID.
	''' </summary>
	Friend NotInheritable Class UndefineAttachments : Inherits ActionBase

		''' <summary>
		''' Registers "undefine-attachments" with no terms or local actions; the set to remove comes
		''' only from the node's ID.
		''' </summary>
		Friend NotInheritable Class Factory : Inherits ActionFactory
			Friend Sub New()
				MyBase.New("undefine-attachments", 0, 0, 0, 0)
			End Sub
			Public Overrides Function Create(node As TreeNode) As Action
				Return New UndefineAttachments(node)
			End Function
		End Class

		''' <summary>
		''' The ID is read once when the rule is built, so every run removes the same set.
		''' </summary>
		Private Sub New(node As TreeNode)
			MyBase.New(node)
			Me.ID = node.GetID
		End Sub
		Private ReadOnly ID As String

		''' <summary>
		''' The node is passed along with the ID to Undefine, and the rule always continues.
		''' </summary>
		Protected Overrides Function Execute(ctx As Context) As Control
			Dim etx As EntityContext = ctx
			etx.Attachments.Undefine(Me.Node, Me.ID)
			Return Control.Continue
		End Function

	End Class

End Namespace
