' Locates a JSON token for a rule node from an id and a path, each given either as a fixed
' attribute or as a nested term evaluated on each call. The constructor chooses the form and
' checks fixed values up front; GetRoot, GetPath and SelectToken then resolve them against the
' context. When JSON is in use and no id is given, the token the context is currently using serves
' as the root.
Imports Sydatra.Rules.Internals
Imports Newtonsoft.Json.Linq

Namespace Library
	Public NotInheritable Class JTokenRef
		Private ReadOnly RefNode As TreeNode
		Private ReadOnly ID As String
		Private ReadOnly IDTerm As Term
		Private ReadOnly HasID As Boolean
		Private ReadOnly PathValue As String
		Private ReadOnly PathTerm As Term
		Private ReadOnly IsPathRequired As Boolean
		''' <summary>
		''' Counts how many of id and path were given as terms rather than attributes, so it is 0, 1
		''' or 2.
		''' </summary>
		Friend ReadOnly Skip As Integer

		Public Sub New(node As TreeNode, Optional pathRequired As Boolean = True)
			RefNode = node
			IsPathRequired = pathRequired
			Dim notUsingJson As Boolean = Not node.Context.IsUsingJSON
			IDTerm = node.GetTerm("id", False)
			If IDTerm IsNot Nothing Then
				HasID = True
				Skip += 1
			ElseIf notUsingJson OrElse node.HasID Then
				' A fixed id is mandatory outside JSON use or when the attribute is present, and
				' it must not be blank.
				ID = node.GetID
				If String.IsNullOrWhiteSpace(ID) Then
					Throw New RuleException(node, "The 'id' attribute must have a value.")
				End If
				HasID = True
			End If
			PathTerm = node.GetTerm("path", False)
			If PathTerm IsNot Nothing Then
				Skip += 1
			ElseIf pathRequired OrElse node.HasPath Then
				PathValue = node.GetPath
				If String.IsNullOrWhiteSpace(PathValue) Then
					Throw New RuleException(node, "The 'path' attribute must have a value.")
				End If
			End If
		End Sub

		Public Function GetPath(ctx As Context) As String
			If PathTerm Is Nothing Then Return PathValue
			Dim p As String = PathTerm.GetString(ctx)
			If String.IsNullOrWhiteSpace(p) Then
				Throw New RuleException(PathTerm.Node, "The path term must have a value.")
			End If
			Return p
		End Function

		Public Function GetRoot(ctx As Context) As JToken
			If Not HasID Then
				Dim t As JToken = Nothing
				If ctx.JTokens.IsUsing(t) Then Return t
			End If
			Return ctx.JTokens.GetToken(RefNode, GetID(ctx))
		End Function

		Public Function SelectToken(ctx As Context) As JToken
			Dim root As JToken = GetRoot(ctx)
			Dim p As String = GetPath(ctx)
			' A blank path here means no path was configured at all, because the constructor and
			' GetPath both reject blank values. When the path is optional, the root itself is then
			' returned.
			If String.IsNullOrWhiteSpace(p) Then
				If Not IsPathRequired Then
					Return root
				Else
					Return Nothing
				End If
			End If
			Return root.SelectToken(p)
		End Function

		Friend Function GetParent(root As JToken, path As String, ByRef name As String) As JToken
			' Splits at the last dot: "a.b.c" gives the name "c" and the parent path "a.b", while
			' "c" alone gives the root as parent.
			Dim i As Integer = path.LastIndexOf("."c)
			If i < 0 Then
				name = path
				Return root
			Else
				name = path.Substring(i + 1)
				path = path.Substring(0, i)
				Dim parent As JToken = root.SelectToken(path)
				If parent Is Nothing Then
					Throw New RuleException(RefNode, My.Resources.Resources.ERR_JSON_PATH_NOT_FOUND, New Object() {path})
				End If
				Return parent
			End If
		End Function

		Private Function GetID(ctx As Context) As String
			If IDTerm Is Nothing Then Return ID
			Dim s As String = IDTerm.GetString(ctx)
			If String.IsNullOrWhiteSpace(s) Then
				Throw New RuleException(IDTerm.Node, My.Resources.Resources.ERR_JSON_ID_REQUIRED)
			End If
			Return s
		End Function
	End Class
End Namespace
