' Keeps procedures in scopes and runs them for a node. Define wraps the action together with a
' closed flag, based on whether the defining scope is nested. Execute resolves the procedure
' through the GetScopes order, pushes a call frame with the node's sub-terms, and runs the action
' via Context.ExecuteScope. It then passes back the Control that ExecuteScope returns.
Namespace Internals
	Friend NotInheritable Class ProcedureScope
		Inherits ScopeBase
		Friend Sub New(ByVal ctx As Context)
			MyBase.New(ctx)
		End Sub
		Friend Sub Define(ByVal node As TreeNode, ByVal id As String, ByVal action As Action)
			Dim scope = GetScope(node)
			' Procedures defined in a scope that is not nested are marked closed; Execute hands
			' this flag to ExecuteScope.
			Dim proc = New Procedure(action, Not scope.IsNested)
			scope.Procedures.Define(node, id, proc)
		End Sub
		Friend Function Execute(ByVal node As TreeNode, ByVal id As String) As Control
			Dim proc = GetProcedure(node, id)
			Context.CallStack.Push(id, node.SubTerms)
			' Popping in Finally keeps the call stack balanced when the action or ExecuteScope
			' throws.
			Try
				Return Context.ExecuteScope(proc.Closed, Function() proc.Action.Execute(Context))
			Finally
				Context.CallStack.Pop()
			End Try
		End Function
		Friend Function GetProcedure(ByVal node As TreeNode, ByVal id As String) As Procedure
			Dim proc As Procedure = Nothing
			For Each scope In GetScopes(node)
				If scope.Procedures.GetProcedure(id, proc) Then Return proc
			Next
			Throw New RuleException(node, My.Resources.ERR_PROC_NOT_DEFINED, id)
		End Function
		Friend Function IsDefined(ByVal node As TreeNode, ByVal id As String) As Boolean
			For Each scope In GetScopes(node)
				If scope.Procedures.IsDefined(id) Then Return True
			Next
			Return False
		End Function
		Friend Sub Undefine(ByVal node As TreeNode, ByVal id As String)
			GetScope(node).Procedures.Undefine(id)
		End Sub
	End Class
End Namespace
