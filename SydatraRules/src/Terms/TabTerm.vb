' Produces a run of tab characters. The count is taken from the first sub-term on each call if one
' is present, or else from the "count" value fixed when the object is built, with 1 as the
' default. A null count yields an empty string and counts under 1 are raised to 1, so -2 gives one
' tab and 4 gives four.
Imports System.Text
Imports Sydatra.Rules.Internals

Namespace Terms
	Friend NotInheritable Class TabTerm
		Inherits StringTerm
		Private ReadOnly Count As Integer
		Private ReadOnly CountTerm As Term
		Friend Sub New(ByVal node As TreeNode)
			MyBase.New(node)
			' When a sub-term is present, "count" is ignored.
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
			' One tab is returned directly; larger counts are joined with a StringBuilder.
			If value = 1 Then Return ControlChars.Tab
			Dim sb = New StringBuilder()
			For index = 1 To value
				sb.Append(ControlChars.Tab)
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
				MyBase.New("tab", 0, 1)
				RegisterLocalTerm("count", Nothing)
			End Sub
			Public Overrides Function Create(ByVal node As TreeNode) As Term
				Return New TabTerm(node)
			End Function
		End Class
	End Class
End Namespace
