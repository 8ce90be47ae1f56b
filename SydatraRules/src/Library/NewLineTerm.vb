' Provides three string terms. new-line and tab repeat CRLF or a tab character a chosen number of
' times, and null always has the value Nothing. The count comes from an optional sub-term,
' evaluated on each call, or else from the node's count setting, read once at construction with 1
' passed to GetInteger. ArgRef uses NullConstant as the value of a missing argument.
Imports Sydatra.Rules.Internals
Imports System.Text

Namespace Library
	Friend NotInheritable Class NewLineTerm
		Inherits StringTerm

		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Sub New()
				MyBase.New("new-line", 0, 1)
				RegisterLocalTerm("count", CType(Nothing, TermFactory))
			End Sub

			Public Overrides Function Create(node As TreeNode) As Term
				Return New NewLineTerm(node)
			End Function
		End Class

		Private ReadOnly Count As Integer
		Private ReadOnly CountTerm As Term

		Friend Sub New(node As TreeNode)
			MyBase.New(node)
			' Only one of CountTerm and Count is used, and GetCount checks CountTerm first.
			If node.SubTerms.Count > 0 Then
				CountTerm = node.SubTerms(0)
			Else
				Count = node.GetInteger("count", 1)
			End If
		End Sub

		Protected Overrides Function GetStringValue(ctx As Context) As String
			Dim i As Integer? = GetCount(ctx)
			' A null count gives an empty string rather than a default.
			If Not i.HasValue Then
				Return String.Empty
			Else
				Dim c As Integer = i.Value
				' Counts below 1 are raised to 1, so 0 or -3 give one CRLF, and 3 gives three
				' CRLFs, six characters.
				If c < 1 Then c = 1
				If c = 1 Then
					Return vbCrLf
				Else
					Dim sb As New StringBuilder
					For i2 As Integer = 1 To c
						sb.Append(vbCrLf)
					Next
					Return sb.ToString
				End If
			End If
		End Function

		Private Function GetCount(ctx As Context) As Integer?
			If CountTerm Is Nothing Then Return Count
			Return CountTerm.GetInteger(ctx)
		End Function
	End Class

	Friend NotInheritable Class NullConstant
		Inherits StringTerm

		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Sub New()
				MyBase.New("null", 0, 0)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Term
				Return New NullConstant(node)
			End Function
		End Class

		Friend Sub New(node As TreeNode)
			MyBase.New(node)
		End Sub

		''' <summary>
		''' Returns Nothing rather than an empty string, so callers see a true null.
		''' </summary>
		Protected Overrides Function GetStringValue(ctx As Context) As String
			Return Nothing
		End Function
	End Class

	Friend NotInheritable Class TabTerm
		Inherits StringTerm

		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Sub New()
				MyBase.New("tab", 0, 1)
				RegisterLocalTerm("count", CType(Nothing, TermFactory))
			End Sub

			Public Overrides Function Create(node As TreeNode) As Term
				Return New TabTerm(node)
			End Function
		End Class

		Private ReadOnly Count As Integer
		Private ReadOnly CountTerm As Term

		Friend Sub New(node As TreeNode)
			MyBase.New(node)
			If node.SubTerms.Count > 0 Then
				CountTerm = node.SubTerms(0)
			Else
				Count = node.GetInteger("count", 1)
			End If
		End Sub

		Protected Overrides Function GetStringValue(ctx As Context) As String
			Dim i As Integer? = GetCount(ctx)
			If Not i.HasValue Then
				Return String.Empty
			Else
				Dim c As Integer = i.Value
				' Uses the same clamping as new-line: 0 gives one tab, and 4 gives four tabs.
				If c < 1 Then c = 1
				If c = 1 Then
					Return vbTab
				Else
					Dim sb As New StringBuilder
					For i2 As Integer = 1 To c
						sb.Append(vbTab)
					Next
					Return sb.ToString
				End If
			End If
		End Function

		Private Function GetCount(ctx As Context) As Integer?
			If CountTerm Is Nothing Then Return Count
			Return CountTerm.GetInteger(ctx)
		End Function
	End Class
End Namespace
