' A term that stands for an argument of the current call. It asks the call stack for the argument
' with its id at its node and forwards operations to that term, or to a null constant when none is
' found. Forwarding runs inside ArgDepth.Execute, so lookups made while evaluating the argument
' follow the argument-depth order in ScopeBase.
Imports Sydatra.Rules.Internals

Namespace Terms
	Friend NotInheritable Class ArgRef
		Inherits TermProxy
		Friend ReadOnly ID As String
		Private ReadOnly NoArg As Term
		Private Sub New(ByVal node As TreeNode)
			MyBase.New(node)
			ID = node.GetID()
			' One null constant is built per reference and reused for every miss.
			NoArg = New NullConstant(node)
		End Sub
		Protected Overrides Function GetTarget(ByVal ctx As Context) As Term
			Return If(ctx.CallStack.GetArg(Node, ID), NoArg)
		End Function
		Protected Overrides Function Invoke(Of T)(ByVal ctx As Context, ByVal op As Func(Of Term, T)) As T
			Return ctx.ArgDepth.Execute(Function() op(GetTarget(ctx)))
		End Function
		Friend NotInheritable Class Factory
			Inherits TermFactory
			Friend Sub New()
				MyBase.New("arg", 0, 0)
			End Sub
			Public Overrides Function Create(ByVal node As TreeNode) As Term
				Return New ArgRef(node)
			End Function
		End Class
	End Class
End Namespace
