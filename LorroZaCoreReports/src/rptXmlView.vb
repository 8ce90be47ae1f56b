' Builds the report layout as a tree of sections. Text sections render their CDATA with data tags
' replaced, and view sections run a ReportView and render their child sections once per result.
' Each result gets its own XmlReportContext, which carries its entity and row ids down into the
' nested sections.
Imports System.Text
Imports System.Xml

Friend MustInherit Class XmlReportSection

#Region "Friend Methods"

	Friend MustOverride Function GenerateSection(ctx As XmlReportContext) As String

#End Region

End Class

Friend NotInheritable Class XmlReportView
	Inherits ReportView

#Region "Constructors"

	''' <summary>
	''' A section element names its view with "view", and an entry in the views list uses "id";
	''' "ext" is optional in both.
	''' </summary>
	Friend Sub New(view As XElement)
		Dim vid As String

		If view.Name = "section" Then
			vid = view.@view
		Else
			vid = view.@id
		End If

		Init(vid, view.@ext)
	End Sub

#End Region

End Class

Friend Class XmlTextSection
	Inherits XmlReportSection

#Region "Internal Fields"

	Private ReadOnly Text As String

#End Region

#Region "Constructors"

	Friend Sub New(node As XCData)
		Text = node.Value
	End Sub

#End Region

#Region "Friend Methods"

	Friend Overrides Function GenerateSection(ctx As XmlReportContext) As String
		Return ctx.ReplaceTags(Text)
	End Function

#End Region

End Class

Friend Class XmlViewSection
	Inherits XmlReportSection

#Region "Private Fields"

	Private ReadOnly Context As String

	Private ReadOnly MaxRows As Integer

	Private ReadOnly View As ReportView

	Private ReadOnly Sections As New List(Of XmlReportSection)

#End Region

#Region "Friend Fields"

	Friend Const TAG As String = "section"

#End Region

#Region "Constructors"

	''' <summary>Creates a new section handler.</summary>
	''' <param name="section">Source XElement.</param>
	Friend Sub New(section As XElement, proc As XmlReportProcessor)
		' An absent "max" leaves MaxRows 0, which Execute treats as no cap.
		Context = section.@context

		If section.@max IsNot Nothing Then
			MaxRows = CInt(section.@max)
		End If

		' When the id is not in the processor's views list, an inline view is built from this
		' section's own attributes.
		View = proc.View(section.@view)

		'# View may be null (no 'view' attribute).
		'# We have to have a view, so create one in-line.
		If View Is Nothing Then _
			View = New XmlReportView(section)

		' Only CDATA and nested section elements are kept; other child nodes are ignored.
		For Each node As XNode In section.Nodes()
			If node.NodeType = XmlNodeType.CDATA Then
				Sections.Add(New XmlTextSection(DirectCast(node, XCData)))
			ElseIf node.NodeType = XmlNodeType.Element Then
				Dim nod As XElement = DirectCast(node, XElement)

				If nod.Name = TAG Then _
					Sections.Add(New XmlViewSection(nod, proc))
			End If
		Next
	End Sub

#End Region

#Region "Friend Methods"

	Friend Overrides Function GenerateSection(ctx As XmlReportContext) As String
		' The context attribute is resolved as a data tag in the outer context, and the result
		' becomes the entity id; for example, a tag giving "12" filters the view to entity 12.
		If Not String.IsNullOrWhiteSpace(Context) Then _
			ctx = New XmlReportContext(ctx, CInt(ctx.ReplaceTag(Context)))

		Dim res As New StringBuilder()

		For Each result As ReportView.Result In View.Execute(ctx, MaxRows)
			Dim ictx As XmlReportContext

			If result.RowID IsNot Nothing Then
				ictx = New XmlReportContext(ctx, result.EntID, result.RowID.Value)
			Else
				ictx = New XmlReportContext(ctx, result.EntID)
			End If

			For Each sct As XmlReportSection In Sections
				res.Append(sct.GenerateSection(ictx))
			Next
		Next

		' Counts are copied to the processor after the loop, so view tags in sections rendered
		' later show this view's totals.
		ctx.ViewTagUpdate()

		Return res.ToString()
	End Function

#End Region

End Class
