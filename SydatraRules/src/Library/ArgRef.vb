' Resolves an arg term by its id against the current call stack and forwards each evaluation to
' the term passed under that id; when none was passed, a null string term stands in.
Imports Sydatra.Rules.Internals

Namespace Library
	Friend NotInheritable Class ArgRef
		Inherits TermProxy

		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Sub New()
				MyBase.New("arg", 0, 0)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Term
				Return New ArgRef(node)
			End Function
		End Class

		Friend ReadOnly ID As String
		Private ReadOnly NoArg As Term

		Private Sub New(node As TreeNode)
			MyBase.New(node)
			ID = node.GetID
			NoArg = New NullConstant(node)
		End Sub

		Protected Overrides Function GetTarget(ctx As Context) As Term
			' The lookup runs on each evaluation rather than at construction, so each call frame
			' supplies its own argument.
			Dim t As Term = ctx.CallStack.GetArg(Node, ID)
			If t Is Nothing Then
				Return NoArg
			Else
				Return t
			End If
		End Function

		Protected Overrides Function Invoke(Of T)(ctx As Context, op As Func(Of Term, T)) As T
			Return ctx.ArgDepth.Execute(Function() op(GetTarget(ctx)))
		End Function
	End Class
End Namespace
