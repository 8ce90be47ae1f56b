Imports System.Xml.Linq

Namespace Internals
	Friend NotInheritable Class XElementScope
		Inherits ScopeBase
		Friend Sub New(ByVal ctx As Context)
			MyBase.New(ctx)
		End Sub
		Friend Sub Define(ByVal node As TreeNode, ByVal id As String, ByVal element As XElement)
			GetScope(node).XElements.Define(node, id, element)
		End Sub
		''' <summary>
		''' A computed id term replaces the literal id. The first scope in GetScopes order that
		''' holds the id wins, so nearer definitions shadow outer ones.
		''' </summary>
		Friend Function GetElement(ByVal node As TreeNode, ByVal id As String, ByVal idTerm As Term) As XElement
			id = GetElementID(id, idTerm)
			Dim element As XElement = Nothing
			For Each scope In GetScopes(node)
				If scope.XElements.GetElement(id, element) Then Return element
			Next
			' An id no scope defines is an error here, never a Nothing result. IsDefined is the
			' non-throwing check.
			Throw New RuleException(node, My.Resources.ERR_XML_NOT_DEFINED, id)
		End Function
		Friend Function IsDefined(ByVal node As TreeNode, ByVal id As String) As Boolean
			For Each scope In GetScopes(node)
				If scope.XElements.IsDefined(id) Then Return True
			Next
			Return False
		End Function
		Friend Sub Undefine(ByVal node As TreeNode, ByVal id As String)
			GetScope(node).XElements.Undefine(id)
		End Sub
		Private Function GetElementID(ByVal id As String, ByVal idTerm As Term) As String
			If idTerm Is Nothing Then Return id
			id = idTerm.GetString(Context)
			' A computed id that is empty or whitespace fails at the id term's node, not at the
			' reference node.
			If String.IsNullOrWhiteSpace(id) Then Throw New RuleException(idTerm.Node, My.Resources.ERR_XML_ID_REQUIRED)
			Return id
		End Function
	End Class
End Namespace
