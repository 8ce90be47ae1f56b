' Keeps JSON tokens under ids in scopes and finds one for a node by walking ScopeBase.GetScopes in
' order, returning the first hit. An id can be passed directly or computed from a term at lookup
' time, and a computed id must not be blank. Define and Undefine touch only the node's own scope,
' so Undefine does not remove an outer definition with the same id.
Imports Newtonsoft.Json.Linq

Namespace Internals
	Friend NotInheritable Class JTokenScope
		Inherits ScopeBase
		Friend Sub New(ByVal ctx As Context)
			MyBase.New(ctx)
		End Sub
		Friend Sub Define(ByVal node As TreeNode, ByVal id As String, ByVal token As JToken)
			GetScope(node).JTokens.Define(node, id, token)
		End Sub
		Friend Function GetToken(ByVal node As TreeNode, ByVal id As String, ByVal idTerm As Term) As JToken
			' idTerm wins over id when present; a term evaluating to "order" looks up "order"
			' whatever id was passed.
			id = GetTokenID(id, idTerm)
			Dim token As JToken = Nothing
			For Each scope In GetScopes(node)
				If scope.JTokens.GetToken(id, token) Then Return token
			Next
			' The error reports the resolved id, which may come from the term.
			Throw New RuleException(node, My.Resources.ERR_JSON_NOT_DEFINED, id)
		End Function
		Friend Function IsDefined(ByVal node As TreeNode, ByVal id As String) As Boolean
			For Each scope In GetScopes(node)
				If scope.JTokens.IsDefined(id) Then Return True
			Next
			Return False
		End Function
		Friend Sub Undefine(ByVal node As TreeNode, ByVal id As String)
			GetScope(node).JTokens.Undefine(id)
		End Sub
		Private Function GetTokenID(ByVal id As String, ByVal idTerm As Term) As String
			If idTerm Is Nothing Then Return id
			id = idTerm.GetString(Context)
			' A term giving Nothing, an empty string or only spaces is reported against the term's
			' own node, not the referencing node.
			If String.IsNullOrWhiteSpace(id) Then Throw New RuleException(idTerm.Node, My.Resources.ERR_JSON_ID_REQUIRED)
			Return id
		End Function
	End Class
End Namespace
