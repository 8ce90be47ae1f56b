' Registers an empty MailAttachments list in the entity context under the node's ID, which is read
' once when the action is built. Add-attachment actions using the same ID then add to this list.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals

Imports LorroZa.Core
Imports LorroZa.Core.Notifications

Namespace Library

	Friend NotInheritable Class DefineAttachments : Inherits ActionBase

		Friend NotInheritable Class Factory : Inherits ActionFactory
			Friend Sub New()
				MyBase.New("define-attachments", 0, 0, 0, 0)
			End Sub
			Public Overrides Function Create(node As TreeNode) As Action
				Return New DefineAttachments(node)
			End Function
		End Class

		Private Sub New(node As TreeNode)
			MyBase.New(node)
			Me.ID = node.GetID
		End Sub
		Private ReadOnly ID As String

		Protected Overrides Function Execute(ctx As Context) As Control
			Dim etx As EntityContext = ctx
			' A new list is created on every execution.
			Dim files As New MailAttachments()
			etx.Attachments.Define(Me.Node, Me.ID, files)
			Return Control.Continue
		End Function

	End Class

End Namespace
