' Produces one or more line breaks. The count comes from the first sub-term, evaluated on each
' call, or otherwise from a "count" value read when the object is built, which defaults to 1. A
' null count gives an empty string and counts below 1 become 1, so 0 or -3 give one newline and 3
' gives three.
Imports System.Text
Imports Sydatra.Rules.Internals

Namespace Terms
	Friend NotInheritable Class NewLineTerm
		Inherits StringTerm
		Private ReadOnly Count As Integer
		Private ReadOnly CountTerm As Term
		Friend Sub New(ByVal node As TreeNode)
			MyBase.New(node)
			' A sub-term takes precedence, and the "count" value is then not read at all.
			If node.SubTerms.Count > 0 Then
				CountTerm = node.SubTerms(0)
			Else
				Count = node.GetInteger("count", 1)
			End If
		End Sub
		Public Overrides Function GetString(ByVal ctx As Context) As String
			Dim cnt = GetCount(ctx)
			If Not cnt.HasValue Then Return String.Empty
			Dim value = cnt.Value
			If value < 1 Then value = 1
			' The single-break case returns directly without building a string.
			If value = 1 Then Return ControlChars.NewLine
			Dim sb = New StringBuilder()
			For index = 1 To value
				sb.Append(ControlChars.NewLine)
			Next
			Return sb.ToString()
		End Function
		Private Function GetCount(ByVal ctx As Context) As Integer?
			If CountTerm Is Nothing Then Return Count
			Return CountTerm.GetInteger(ctx)
		End Function
		Friend NotInheritable Class Factory
			Inherits TermFactory
			Friend Sub New()
				MyBase.New("new-line", 0, 1)
				RegisterLocalTerm("count", Nothing)
			End Sub
			Public Overrides Function Create(ByVal node As TreeNode) As Term
				Return New NewLineTerm(node)
			End Function
		End Class
	End Class
End Namespace
