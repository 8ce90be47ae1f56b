' Rule action that formats its sub-terms into a message and adds it to the current task as
' information. It then lets rule execution continue.
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals

Namespace Library

	''' <summary>
	''' Add an information message to the task (does not write to data tags)
	''' </summary>
	Friend NotInheritable Class TaskInfo
		Inherits ActionBase

		Private Sub New(node As TreeNode)
			MyBase.New(node)
		End Sub

		Protected Overrides Function Execute(ctx As Context) As Control
			Dim appCtx = DirectCast(ctx, EntityContext)
			' With no task in the context, or a blank formatted message, nothing is added, but
			' execution still continues.
			If appCtx.Task IsNot Nothing Then
				Dim msg = If(ctx.Format(MyBase.Node, MyBase.Node.SubTerms), String.Empty)
				If Not String.IsNullOrWhiteSpace(msg) Then appCtx.Task.AddInfo(msg)
			End If
			Return Control.Continue
		End Function

		Friend NotInheritable Class Factory
            Inherits ActionFactory

			Friend Sub New()
				MyBase.New("task-info", 0, Integer.MaxValue, 0, 0)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Sydatra.Rules.Internals.Action
				Return New TaskInfo(node)
			End Function

		End Class

	End Class

End Namespace
