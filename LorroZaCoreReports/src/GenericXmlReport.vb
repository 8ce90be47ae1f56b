Imports LorroZa.Core.DataTags

Public NotInheritable Class GenericXmlReport
	Inherits HtmlReport

	Friend Sub New(report As ReportTemplate)
		MyBase.New(report)
	End Sub

	Public Overrides Function GenerateReport() As String
		Dim array = Report.GetContent
		' A template with no stored content yields an empty string instead of a report.
		If array Is Nothing Then Return String.Empty
		Dim stream = New IO.MemoryStream(array)
		' The template bytes are read through this processor, whose session receives the report
		' handler below before GenerateReport is called.
		Dim processor = New XmlReportProcessor(stream)

		If Report IsNot Nothing Then
			' Lets "report" tags resolve. All other tags resolve against ContextID.
			processor.Session.Register(New ReportTagHandler(Report))
		End If

		Return processor.GenerateReport(ContextID)
	End Function

End Class
