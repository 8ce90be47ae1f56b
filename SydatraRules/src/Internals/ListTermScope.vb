' Holds list terms by id in scopes and resolves them for a node through the search order in
' ScopeBase.GetScopes, stopping at the first scope that has the id. GetList can take its id from a
' term evaluated at lookup time, which must give a non-blank string. Defining and undefining
' affect only the scope GetScope chooses for the node.
Namespace Internals
	Friend NotInheritable Class ListTermScope
		Inherits ScopeBase
		Friend Sub New(ByVal ctx As Context)
			MyBase.New(ctx)
		End Sub
		Friend Sub Define(ByVal node As TreeNode, ByVal id As String, ByVal list As IListTerm)
			GetScope(node).Lists.Define(node, id, list)
		End Sub
		Friend Function GetList(ByVal node As TreeNode, ByVal id As String, ByVal idTerm As Term) As IListTerm
			' A supplied idTerm replaces the id argument completely.
			id = GetListID(id, idTerm)
			Dim list As IListTerm = Nothing
			For Each scope In GetScopes(node)
				If scope.Lists.GetList(id, list) Then Return list
			Next
			Throw New RuleException(node, My.Resources.ERR_LIST_NOT_DEFINED, id)
		End Function
		Friend Function IsDefined(ByVal node As TreeNode, ByVal id As String) As Boolean
			For Each scope In GetScopes(node)
				If scope.Lists.IsDefined(id) Then Return True
			Next
			Return False
		End Function
		Friend Sub Undefine(ByVal node As TreeNode, ByVal id As String)
			GetScope(node).Lists.Undefine(id)
		End Sub
		Private Function GetListID(ByVal id As String, ByVal idTerm As Term) As String
			If idTerm Is Nothing Then Return id
			id = idTerm.GetString(Context)
			' A blank computed id is an error tied to the term's node rather than being looked up.
			If String.IsNullOrWhiteSpace(id) Then Throw New RuleException(idTerm.Node, My.Resources.ERR_LIST_ID_REQUIRED)
			Return id
		End Function
	End Class
End Namespace
