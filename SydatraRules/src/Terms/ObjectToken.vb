' Exposes a JSON token as text. Reading serialises the token, and assigning parses the assigned
' string as JSON and replaces the token with the result. GetToken resolves the root through a
' JTokenRef and then an optional path on each call, so results follow the current context. The
' format flag, on by default, chooses indented output over the compact form.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Sydatra.Rules.Internals

Namespace Terms
	
	Friend NotInheritable Class ObjectToken
		Inherits StringTerm
		
		Private ReadOnly Ref As JTokenRef
		Private ReadOnly Formatted As Boolean
		
		Private Sub New(Node As TreeNode)
			MyBase.New(Node)
			
			Me.Ref = New JTokenRef(Node, False)
			Me.Formatted = Node.GetBoolean("format", True)
			
		End Sub
		
		Public Overrides Sub AssignTo(ctx As Context, that As Term)
			
			Dim token As JToken = Me.GetToken(ctx)
			If token Is Nothing Then Exit Sub
			
			Dim value As String = that.GetString(ctx)
			
			' A null string becomes a null replacement; text that is not valid JSON makes
			' JToken.Parse throw, and that exception is not wrapped here.
			If value Is Nothing Then
				token.Replace(Nothing)
			Else
				token.Replace(JToken.Parse(value))
			End If
			
		End Sub
		
		Public Overrides Function GetString(ctx As Context) As String
			
			Dim value As JToken = Me.GetToken(ctx)
			
			' An explicit JSON null reads as Nothing rather than the text "null".
			If value Is Nothing OrElse value.Type = JTokenType.Null Then Return Nothing
			
			If Me.Formatted Then
				Return value.ToString
			Else
				Return value.ToString(Formatting.None)
			End If
			
		End Function
		
		Private Function GetToken(ctx As Context) As JToken
			
			Dim root As JToken = Me.Ref.GetRoot(ctx)
			If root Is Nothing Then Return Nothing
			
			Dim path As String = Me.Ref.GetTokenPath(ctx)
			
			' A blank or whitespace path means the root itself; otherwise SelectToken returns
			' Nothing when no token matches, and both callers treat that as absent.
			If String.IsNullOrWhiteSpace(path) Then
				Return root
			Else
				Return root.SelectToken(path)
			End If
			
		End Function
		
		Friend NotInheritable Class Factory
			Inherits TermFactory
			
			Friend Sub New()
				MyBase.New({"json", "json-object"}, 0, 2)
				
				RegisterStringTerm("id")
				RegisterStringTerm("path")
				
			End Sub
			
			Public Overrides Function Create(Node As TreeNode) As Term
				
				Return New ObjectToken(Node)
				
			End Function
			
		End Class
		
	End Class
	
End Namespace
