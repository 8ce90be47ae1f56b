' Rule action that flushes the current Sydatra.Data session and then lets rule processing
' continue. The nested factory builds one instance for each tree node it is given.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals

Namespace Library
	Friend NotInheritable Class FlushSession
		Inherits ActionBase

		Private Sub New(node As TreeNode)
			MyBase.New(node)
		End Sub

		Protected Overrides Function Execute(ctx As Context) As Control
			Sydatra.Data.CurrentSession.Flush()

			Return Control.Continue
		End Function

#Region " Factory "

		Friend NotInheritable Class Factory
			Inherits ActionFactory

			Friend Sub New()
				MyBase.New("flush", 0, 0, 0, 0)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Action
				Return New FlushSession(node)
			End Function
		End Class

#End Region

	End Class
End Namespace
