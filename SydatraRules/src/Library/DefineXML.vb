' Provides the define-xml and undefine-xml actions, which add or remove an XML element under the
' node's id in the context's XElements collection. The text for define-xml comes from an optional
' sub-term, evaluated on each execution, or else from the node's own string value, read once at
' construction. That text is parsed with XElement.Parse before it is stored. Both actions always
' return Continue.
Imports Sydatra.Rules.Internals

Namespace Library
	Friend NotInheritable Class DefineXML
		Inherits ActionBase

		Friend NotInheritable Class Factory
			Inherits ActionFactory

			Friend Sub New()
				MyBase.New("define-xml", 0, 1, 0, 0)
				RegisterStringTerm("value")
			End Sub

			Public Overrides Function Create(node As TreeNode) As Action
				Return New DefineXML(node)
			End Function
		End Class

		Private ReadOnly ID As String
		Private ReadOnly Value As String
		Private ReadOnly ValueTerm As Term

		Private Sub New(node As TreeNode)
			MyBase.New(node)
			ID = node.GetID
			' Only one of ValueTerm and Value is set; GetValue falls back to the literal Value
			' only when ValueTerm is Nothing.
			If node.SubTerms.Count > 0 Then
				ValueTerm = node.SubTerms(0)
			Else
				Value = node.GetStringValue
			End If
		End Sub

		Protected Overrides Function Execute(ctx As Context) As Control
			Dim x As XElement = CreateElement(ctx)
			ctx.XElements.Define(Node, ID, x)
			Return Control.Continue
		End Function

		Private Function CreateElement(ctx As Context) As XElement
			Dim str As String = GetValue(ctx)
			' Null or whitespace text is rejected before parsing. Any parse failure, such as two
			' root elements in "<a/><b/>", is wrapped in a RuleException that carries the node.
			If String.IsNullOrWhiteSpace(str) Then
				Throw New RuleException(Node, "XML must not be null or empty.")
			End If
			Try
				Return XElement.Parse(str)
			Catch ex As Exception
				Throw New RuleException(Node, ex, "Failed to parse XML.")
			End Try
		End Function

		Protected Function GetValue(ctx As Context) As String
			If ValueTerm Is Nothing Then Return Value
			Return ValueTerm.GetString(ctx)
		End Function
	End Class

	Friend NotInheritable Class UndefineXML
		Inherits ActionBase

		Friend NotInheritable Class Factory
			Inherits ActionFactory

			Friend Sub New()
				MyBase.New("undefine-xml", 0, 0, 0, 0)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Action
				Return New UndefineXML(node)
			End Function
		End Class

		Private ReadOnly ID As String

		Private Sub New(node As TreeNode)
			MyBase.New(node)
			ID = node.GetID
		End Sub

		Protected Overrides Function Execute(ctx As Context) As Control
			ctx.XElements.Undefine(Node, ID)
			Return Control.Continue
		End Function
	End Class
End Namespace
