' Stores function terms under ids in scopes and looks them up for a node, taking the first match
' in the order ScopeBase.GetScopes yields. Define and Undefine act only on the one scope GetScope
' picks for the node. Evaluate finds the term, pushes a call frame holding the node's sub-terms,
' and runs the caller's operation on the term.
Namespace Internals
	Friend NotInheritable Class FunctionScope
		Inherits ScopeBase
		Friend Sub New(ByVal ctx As Context)
			MyBase.New(ctx)
		End Sub
		Friend Sub Define(ByVal node As TreeNode, ByVal id As String, ByVal func As Term)
			GetScope(node).Functions.Define(node, id, func)
		End Sub
		Friend Function Evaluate(Of T)(ByVal node As TreeNode, ByVal id As String, ByVal op As Func(Of Term, T)) As T
			Dim func = GetFunction(node, id)
			Context.CallStack.Push(id, node.SubTerms)
			' The frame is popped in Finally so the call stack stays balanced even when op throws.
			Try
				Return op(func)
			Finally
				Context.CallStack.Pop()
			End Try
		End Function
		Friend Function GetFunction(ByVal node As TreeNode, ByVal id As String) As Term
			Dim func As Term = Nothing
			For Each scope In GetScopes(node)
				If scope.Functions.GetFunction(id, func) Then Return func
			Next
			' Reached only after every yielded scope misses; IsDefined is the lookup that does not
			' throw.
			Throw New RuleException(node, My.Resources.ERR_FUNC_NOT_DEFINED, id)
		End Function
		Friend Function IsDefined(ByVal node As TreeNode, ByVal id As String) As Boolean
			For Each scope In GetScopes(node)
				If scope.Functions.IsDefined(id) Then Return True
			Next
			Return False
		End Function
		Friend Sub Undefine(ByVal node As TreeNode, ByVal id As String)
			GetScope(node).Functions.Undefine(id)
		End Sub
	End Class
End Namespace
