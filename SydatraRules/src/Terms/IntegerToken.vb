' Reads and writes a JSON token as a nullable integer. The token is located through a JTokenRef
' built from the node's optional id and path string terms. GetInteger and AssignTo both resolve
' the token on every evaluation, so each sees the current context's document.
Imports Newtonsoft.Json.Linq
Imports Sydatra.Rules.Internals

Namespace Terms
	
	Friend NotInheritable Class IntegerToken
		Inherits IntegerTerm
		
		Private ReadOnly Ref As JTokenRef
		
		Private Sub New(Node As TreeNode)
			MyBase.New(Node)
			
			Me.Ref = New JTokenRef(Node, True)
			
		End Sub
		
		Public Overrides Sub AssignTo(ctx As Context, that As Term)
			
			Dim target As JToken = Me.Ref.SelectToken(ctx)
			
			' A missing target leaves the document unchanged instead of creating the token.
			If target Is Nothing Then Exit Sub
			
			Dim value As Integer? = that.GetInteger(ctx)
			
			If value Is Nothing Then
				target.Replace(Nothing)
			Else
				target.Replace(value.Value)
			End If
			
		End Sub
		
		Public Overrides Function GetInteger(ctx As Context) As Integer?
			
			Dim value As JToken = Me.Ref.SelectToken(ctx)
			
			' An absent token and an explicit JSON null both read as Nothing.
			If value Is Nothing OrElse value.Type = JTokenType.Null Then Return Nothing
			
			Try
				' CInt uses JToken's explicit integer conversion, so a non-numeric string fails
				' here and is reported with this node and the offending token.
				Return CInt(value)
			Catch ex As Exception
				Throw New RuleException(Me.Node, ex, My.Resources.ERR_CONVERT_STRING_TO_INT32, value)
			End Try
			
		End Function
		
		Friend NotInheritable Class Factory
			Inherits TermFactory
			
			Friend Sub New()
				MyBase.New("json-int", 0, 2)
				
				RegisterStringTerm("id")
				RegisterStringTerm("path")
				
			End Sub
			
			Public Overrides Function Create(Node As TreeNode) As Term
				
				Return New IntegerToken(Node)
				
			End Function
			
		End Class
		
	End Class
	
End Namespace
