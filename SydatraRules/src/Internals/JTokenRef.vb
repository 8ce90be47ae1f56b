' Describes where a JSON value is found: the defined token to start from, and the path to select
' under it. Each part is either a fixed string read from the node when the object is built, or a
' term evaluated on each call. SelectToken resolves the root through Context.JTokens, then applies
' the path to it.
Imports Newtonsoft.Json.Linq

Namespace Internals
	Friend NotInheritable Class JTokenRef
		Private ReadOnly Node As TreeNode
		Private ReadOnly ID As String
		Private ReadOnly IDTerm As Term
		Private ReadOnly Path As String
		Private ReadOnly PathTerm As Term
		''' <summary>
		''' Counts how many of id and path were given as terms, so it is 0, 1 or 2.
		''' </summary>
		Friend ReadOnly Skip As Integer
		Friend Sub New(ByVal refNode As TreeNode, Optional ByVal pathRequired As Boolean = True)
			Node = refNode
			IDTerm = refNode.GetTerm("id", False)
			If IDTerm Is Nothing Then
				ID = refNode.GetID()
			Else
				Skip += 1
			End If
			PathTerm = refNode.GetTerm("path", False)
			If PathTerm Is Nothing Then
				' With no path term and pathRequired False, Path stays Nothing unless the node has
				' a path, so GetTokenPath can return Nothing.
				If pathRequired OrElse refNode.HasPath() Then Path = refNode.GetPath()
			Else
				Skip += 1
			End If
		End Sub
		Friend Function GetRoot(ByVal ctx As Context) As JToken
			' ID is used only when IDTerm is Nothing; otherwise the scope evaluates IDTerm to get
			' the id.
			Return ctx.JTokens.GetToken(Node, ID, IDTerm)
		End Function
		Friend Function GetTokenPath(ByVal ctx As Context) As String
			If PathTerm Is Nothing Then Return Path
			Return PathTerm.GetString(ctx)
		End Function
		Friend Function SelectToken(ByVal ctx As Context) As JToken
			Dim root = GetRoot(ctx)
			If root Is Nothing Then Return Nothing
			Dim tokenPath = GetTokenPath(ctx)
			' A missing or blank path yields Nothing rather than the root token itself.
			If String.IsNullOrWhiteSpace(tokenPath) Then Return Nothing
			Return root.SelectToken(tokenPath)
		End Function
	End Class
End Namespace
