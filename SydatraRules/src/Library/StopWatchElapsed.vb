' Returns, as a Long, the elapsed value that the evaluation context's stopwatch collection holds
' for this node's ID. It reads no sub-terms.
Imports Sydatra.Rules.Internals

Namespace Library

	''' <summary>
	''' Gets the number of milliseconds between the Start and Stop method.
	''' </summary>
	Friend NotInheritable Class StopWatchElapsed

		Inherits LongTerm

		Private ReadOnly ID As String

		Private Sub New(node as TreeNode)
			MyBase.New(node)
			' The ID is read once at construction, defaulting to Nothing, and is used as the
			' lookup key on every evaluation.
			ID = node.GetID(Nothing)
		End Sub

		Protected Overrides Function GetLongValue(ctx as Context) As Long?
			Return ctx.StopWatches.Elapsed(ID)
		End Function

		Friend NotInheritable Class Factory

            Inherits TermFactory

            Friend Sub New()
                MyBase.New("stopwatch-elapsed", 0, 0)
			End Sub

			Public Overrides Function Create(ByVal node as TreeNode) As Term

				Return New StopWatchElapsed(node)

			End Function

		End Class

	End Class

End Namespace
