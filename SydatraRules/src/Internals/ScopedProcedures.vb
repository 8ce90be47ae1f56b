' Holds named procedures per scope, each pairing an action with a Closed flag set at definition.
' Define marks a procedure closed when its defining scope is not nested. Execute finds the
' procedure through the scopes from GetScopes and pushes the call onto the context call stack. It
' then runs the action through Context.ExecuteScope with that flag, and pops the stack afterwards
' even on failure.
Namespace Internals
	Friend NotInheritable Class ProcedureMap
		Inherits ObjectMap(Of Procedure)
	End Class
	Friend NotInheritable Class Procedure
		Friend Sub New(ByVal action As Action, ByVal closed As Boolean)
			Me.Action = action
			Me.Closed = closed
		End Sub
		Friend ReadOnly Action As Action
		''' <summary>
		''' Handed to Context.ExecuteScope on each run. Unlike Action it is settable, so its value
		''' can differ from what Define recorded.
		''' </summary>
		Friend Property Closed As Boolean
	End Class
	Friend NotInheritable Class ScopedProcedures
		Inherits ScopeSelector

		' =====================================================================

		Friend Sub New(ByVal ctx As Context)
			MyBase.New(ctx)
		End Sub

		Friend Sub Define(ByVal node As TreeNode, ByVal id As String, ByVal action As Action)
			Dim scope = GetScope(node)
			If scope.Procedures.IsDefined(id) Then Throw New RuleException(node, My.Resources.ERR_PROC_ALREADY_DEFINED, id)
			' Example: a procedure defined in a nested scope gets Closed = False, and one defined
			' in a non-nested scope gets True.
			Dim proc = New Procedure(action, Not scope.IsNested)
			scope.Procedures.Define(id, proc)
		End Sub

		Friend Function Execute(ByVal node As TreeNode, ByVal id As String) As Control
			' Lookup happens before the push, so an undefined ID throws without touching the call
			' stack.
			Dim proc = GetProcedure(node, id)
			Context.CallStack.Push(id, node.SubTerms)
			Try
				Return Context.ExecuteScope(proc.Closed, Function() proc.Action.Execute(Context))
			Finally
				Context.CallStack.Pop()
			End Try
		End Function

		Friend Function GetProcedure(ByVal node As TreeNode, ByVal id As String) As Procedure
			Dim proc As Procedure = Nothing
			For Each scope In GetScopes(node)
				If scope.Procedures.GetObject(id, proc) Then Return proc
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
			Dim scope = GetScope(node)
			scope.Procedures.Undefine(id)
		End Sub

		Friend Function GetDefined(ByVal node As TreeNode) As String
			Dim scope = GetScope(node)
			Return scope.Procedures.GetDefined()
		End Function

		Friend Function HasDefined(ByVal node As TreeNode) As Boolean
			Dim scope = GetScope(node)
			Return scope.Procedures.HasDefined()
		End Function
	End Class
End Namespace
