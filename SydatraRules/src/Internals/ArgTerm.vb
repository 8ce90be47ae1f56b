' Wraps one argument node as a proxy term. Its ID is read from the node once, at construction, and
' its target is always the node's first sub-term.
Imports Sydatra.Config
Imports Sydatra.Structure

Namespace Internals
	Friend NotInheritable Class ArgTerm
		Inherits TermProxy

		' =====================================================================

		Friend Sub New(ByVal node As TreeNode)
			MyBase.New(node)
			Me.ID = node.GetID()
		End Sub

		Friend ReadOnly ID As String

		''' <summary>
		''' The context is ignored: the argument always forwards to its first sub-term, so whatever
		''' evaluates the proxy sees that term.
		''' </summary>
		Protected Overrides Function GetTarget(ByVal ctx As Context) As Term
			Return Node.SubTerms(0)
		End Function

		' =====================================================================
		' Integration
		' =====================================================================

		Friend NotInheritable Class Factory
			Inherits LocalTermFactory
			Friend Sub New()
				MyBase.New(1, 1)
			End Sub
			''' <summary>
			''' Shared factory whose Create builds a new ArgTerm for each node it is given.
			''' </summary>
			Friend Shared ReadOnly Property Instance As New Factory
			Public Overrides Function Create(node As TreeNode) As Term
				Return New ArgTerm(node)
			End Function
		End Class

	End Class
End Namespace
