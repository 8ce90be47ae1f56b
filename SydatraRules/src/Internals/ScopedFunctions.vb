' Keeps user-defined function terms in per-scope maps chosen through ScopeSelector. Define,
' Undefine and the listing calls act only on the scope selected for the node. Lookups walk the
' scopes from GetScopes and return the first match. Evaluate brackets each call with a push and a
' pop on the context call stack, so the stack is restored even when the function throws.
Namespace Internals
	Friend NotInheritable Class FunctionMap
		Inherits ObjectMap(Of Term)
	End Class
	Friend NotInheritable Class ScopedFunctions
		Inherits ScopeSelector

		' =====================================================================

		Friend Sub New(ByVal ctx As Context)
			MyBase.New(ctx)
		End Sub

		Friend Sub Define(ByVal node As TreeNode, ByVal id As String, ByVal func As Term)
			Dim scope As Scope = GetScope(node)
			' Only the selected scope is checked, so a function of the same ID in another scope
			' does not block this definition.
			If scope.Functions.IsDefined(id) Then Throw New RuleException(node, My.Resources.ERR_FUNC_ALREADY_DEFINED, id)
			scope.Functions.Define(id, func)
		End Sub

		Friend Function Evaluate(Of T)(ByVal node As TreeNode, ByVal id As String, ByVal op As Func(Of Term, T)) As T
			' Lookup happens before the push, so an undefined ID throws without touching the call
			' stack.
			Dim func = GetFunction(node, id)
			Context.CallStack.Push(id, node.SubTerms)
			Try
				Return op(func)
			Finally
				Context.CallStack.Pop()
			End Try
		End Function

		Friend Function GetFunction(ByVal node As TreeNode, ByVal id As String) As Term
			Dim func As Term = Nothing
			For Each scope In GetScopes(node)
				If scope.Functions.GetObject(id, func) Then Return func
			Next
			Throw New RuleException(node, My.Resources.ERR_FUNC_NOT_DEFINED, id)
		End Function

		Friend Function IsDefined(ByVal node As TreeNode, ByVal id As String) As Boolean
			For Each scope In GetScopes(node)
				If scope.Functions.IsDefined(id) Then Return True
			Next
			Return False
		End Function

		Friend Sub Undefine(ByVal node As TreeNode, ByVal id As String)
			Dim scope = GetScope(node)
			scope.Functions.Undefine(id)
		End Sub

		Friend Function GetDefined(ByVal node As TreeNode) As String
			Dim scope = GetScope(node)
			Return scope.Functions.GetDefined()
		End Function

		Friend Function HasDefined(ByVal node As TreeNode) As Boolean
			Dim scope = GetScope(node)
			Return scope.Functions.HasDefined()
		End Function
	End Class
End Namespace
