' Stores list terms per scope on top of ScopeSelector. Definition and removal happen in the node's
' own scope, while lookup searches the scopes from GetScopes and the first match wins. A list can
' be named either by a fixed ID or by a term that is evaluated when the list is looked up.
Imports System.Collections.Generic

Namespace Internals
	Friend NotInheritable Class ScopedListTerms
		Inherits ScopeSelector

		' =====================================================================

		Friend Sub New(ByVal ctx As Context)
			MyBase.New(ctx)
		End Sub

		Friend Sub Define(ByVal node As TreeNode, ByVal id As String, ByVal list As IListTerm)
			Dim scope As Scope = GetScope(node)
			If scope.Lists.IsDefined(id) Then Throw New RuleException(node, My.Resources.ERR_LIST_ALREADY_DEFINED, id)
			scope.Lists.Define(id, list)
		End Sub

		''' <summary>
		''' When idTerm is given, its string value replaces id entirely. A null or whitespace result
		''' is an error, not a fallback to id.
		''' </summary>
		Friend Function GetList(ByVal node As TreeNode, ByVal id As String, ByVal idTerm As Term) As IListTerm
			id = GetListID(id, idTerm)
			Dim list As IListTerm = Nothing
			For Each scope In GetScopes(node)
				If scope.Lists.GetObject(id, list) Then Return list
			Next
			Throw New RuleException(node, My.Resources.ERR_LIST_NOT_DEFINED, id)
		End Function

		''' <summary>
		''' Unlike GetList, this checks only the literal id and never evaluates a term.
		''' </summary>
		Friend Function IsDefined(ByVal node As TreeNode, ByVal id As String) As Boolean
			For Each scope In GetScopes(node)
				If scope.Lists.IsDefined(id) Then Return True
			Next
			Return False
		End Function

		Friend Sub Undefine(ByVal node As TreeNode, ByVal id As String)
			Dim scope = GetScope(node)
			scope.Lists.Undefine(id)
		End Sub

		Friend Function GetDefined(ByVal node As TreeNode) As String
			Dim scope = GetScope(node)
			Return scope.Lists.GetDefined()
		End Function

		Friend Function HasDefined(ByVal node As TreeNode) As Boolean
			Dim scope = GetScope(node)
			Return scope.Lists.HasDefined()
		End Function

		Private Function GetListID(ByVal id As String, ByVal idTerm As Term) As String
			If idTerm Is Nothing Then Return id
			id = idTerm.GetString(Context)
			If String.IsNullOrWhiteSpace(id) Then Throw New RuleException(idTerm.Node, My.Resources.ERR_LIST_ID_REQUIRED)
			Return id
		End Function
	End Class
End Namespace
