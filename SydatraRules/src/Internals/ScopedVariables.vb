' Manages variables per scope on top of ScopeSelector. Definitions and removals go to the scope
' selected for a node, and lookups walk the scopes from GetScopes until one holds the ID.
' VariableMap, unlike the other maps here, is constructed with the context.
Namespace Internals
	Friend NotInheritable Class VariableMap
		Inherits ObjectMap(Of IVariable)
		Friend Sub New(ByVal ctx As Context)
			MyBase.New(ctx)
		End Sub
	End Class
	Friend NotInheritable Class ScopedVariables
		Inherits ScopeSelector

		' =====================================================================

		Friend Sub New(ByVal ctx As Context)
			MyBase.New(ctx)
		End Sub

		Friend Sub Define(ByVal node As TreeNode, ByVal id As String, ByVal var As IVariable)
			Dim scope As Scope = GetScope(node)
			' A duplicate ID in the same scope is an error. Other scopes are not checked, so the
			' same ID can exist in several of them.
			If scope.Variables.IsDefined(id) Then Throw New RuleException(node, My.Resources.ERR_VAR_ALREADY_DEFINED, id)
			scope.Variables.Define(id, var)
		End Sub

		Friend Function GetVariable(ByVal node As TreeNode, ByVal id As String) As IVariable
			Dim var As IVariable = Nothing
			For Each scope In GetScopes(node)
				If scope.Variables.GetObject(id, var) Then Return var
			Next
			' Reached only when no scope from GetScopes holds the ID.
			Throw New RuleException(node, My.Resources.ERR_VAR_NOT_DEFINED, id)
		End Function

		Friend Function IsDefined(ByVal node As TreeNode, ByVal id As String) As Boolean
			For Each scope In GetScopes(node)
				If scope.Variables.IsDefined(id) Then Return True
			Next
			Return False
		End Function

		Friend Sub Undefine(ByVal node As TreeNode, ByVal id As String)
			Dim scope = GetScope(node)
			scope.Variables.Undefine(id)
		End Sub

		Friend Function GetDefined(ByVal node As TreeNode) As String
			Dim scope = GetScope(node)
			Return scope.Variables.GetDefined()
		End Function

		Friend Function HasDefined(ByVal node As TreeNode) As Boolean
			Dim scope = GetScope(node)
			Return scope.Variables.HasDefined()
		End Function
	End Class
End Namespace
