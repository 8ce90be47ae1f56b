Namespace Internals
	''' <summary>
	''' Has no constructor of its own, so the map is built without a context and Undefine only drops
	''' the entry.
	''' </summary>
	Friend NotInheritable Class MapMap
		Inherits ObjectMap(Of Library.Map)
	End Class
	Friend NotInheritable Class ScopedMaps
		Inherits ScopeSelector

		Friend Sub New(ByVal ctx As Context)
			MyBase.New(ctx)
		End Sub

		Friend Sub Define(ByVal node As TreeNode, ByVal id As String, ByVal map As Library.Map)
			Dim scope As Scope = GetScope(node)
			' Only the one scope that GetScope picks is checked, so the same id may still exist in
			' another scope.
			If scope.Maps.IsDefined(id) Then Throw New RuleException(node, My.Resources.ERR_MAP_ALREADY_DEFINED, id)
			scope.Maps.Define(id, map)
		End Sub

		Friend Function GetMap(ByVal node As TreeNode, ByVal id As String, ByVal idTerm As Term) As Library.Map
			' An id term, when given, replaces the literal id and is evaluated on each lookup.
			id = GetMapID(id, idTerm)
			Dim map As Library.Map = Nothing
			' The first scope, in GetScopes order, that holds the id wins.
			For Each scope In GetScopes(node)
				If scope.Maps.GetObject(id, map) Then Return map
			Next
			Throw New RuleException(node, My.Resources.ERR_MAP_NOT_DEFINED, id)
		End Function

		Friend Function IsDefined(ByVal node As TreeNode, ByVal id As String) As Boolean
			For Each scope In GetScopes(node)
				If scope.Maps.IsDefined(id) Then Return True
			Next
			Return False
		End Function

		Friend Sub Undefine(ByVal node As TreeNode, ByVal id As String)
			' Unlike GetMap and IsDefined, this touches only the single scope; an id absent there
			' is ignored.
			GetScope(node).Maps.Undefine(id)
		End Sub

		Friend Function GetDefined(ByVal node As TreeNode) As String
			Return GetScope(node).Maps.GetDefined()
		End Function

		Friend Function HasDefined(ByVal node As TreeNode) As Boolean
			Return GetScope(node).Maps.HasDefined()
		End Function

		Private Function GetMapID(ByVal id As String, ByVal idTerm As Term) As String
			If idTerm Is Nothing Then Return id
			id = idTerm.GetString(Context)
			If String.IsNullOrWhiteSpace(id) Then Throw New RuleException(idTerm.Node, My.Resources.ERR_MAP_ID_REQUIRED)
			Return id
		End Function
	End Class
End Namespace
