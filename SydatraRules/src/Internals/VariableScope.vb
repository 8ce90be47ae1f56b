Namespace Internals
	Friend NotInheritable Class VariableScope
		Inherits ScopeBase
		Friend Sub New(ByVal ctx As Context)
			MyBase.New(ctx)
		End Sub
		Friend Sub Define(ByVal node As TreeNode, ByVal id As String, ByVal var As IVariable)
			GetScope(node).Variables.Define(node, id, var)
		End Sub
		''' <summary>
		''' No computed-id form exists for variables: the literal id is searched in GetScopes order.
		''' An undefined name throws instead of returning Nothing.
		''' </summary>
		Friend Function GetVariable(ByVal node As TreeNode, ByVal id As String) As IVariable
			Dim var As IVariable = Nothing
			For Each scope In GetScopes(node)
				If scope.Variables.GetVariable(id, var) Then Return var
			Next
			Throw New RuleException(node, My.Resources.ERR_VAR_NOT_DEFINED, id)
		End Function
		Friend Function IsDefined(ByVal node As TreeNode, ByVal id As String) As Boolean
			For Each scope In GetScopes(node)
				If scope.Variables.IsDefined(id) Then Return True
			Next
			Return False
		End Function
		''' <summary>
		''' Removes the id only from the scope GetScope picks, even if an outer scope also defines
		''' it.
		''' </summary>
		Friend Sub Undefine(ByVal node As TreeNode, ByVal id As String)
			GetScope(node).Variables.Undefine(id)
		End Sub
	End Class
End Namespace
