' Fills a Word template by replacing every match of the data-tag pattern with the text the
' data-tag session returns for it, then streams or saves the document. ProcessTemplate must run
' before ToStream or Save, and the session can resolve "report" tags through the handler
' registered in the constructor.
Imports Aspose.Words
Imports LorroZa.Core.DataTags

Public NotInheritable Class GenericWordReport
	Inherits ReportBase
	Implements IReplacingCallback

	Private ReadOnly Session As DataTagSession

	Private ReadOnly Template As WordExporter

	Friend Sub New(report As ReportTemplate)
		MyBase.New(report)

		Session = New DataTagSession(Nothing, Nothing, Nothing, Nothing)
		Session.Register(New ReportTagHandler(report))

		Template = New WordExporter
	End Sub

	Public Overrides Function Export() As IO.MemoryStream
		ProcessTemplate()
		Return Template.ToStream()
	End Function

	Public Overrides Sub Export(path As String)
		ProcessTemplate()
		Template.Save(path)
	End Sub

	Public Overrides Function GetReportMimeType() As String
		Return "application/msword"
	End Function

	'---------------------------------------------------------------------------
	' Implementation
	'---------------------------------------------------------------------------

	Private Sub ProcessTemplate()

		Dim array = Report.GetContent()

		If array IsNot Nothing Then
			Template.Load(New IO.MemoryStream(array))
		End If

		' Each regex match is handed to IReplacingCallback_Replacing below, which supplies its
		' replacement text.
		Template.Document.Range.Replace(DataTagSession.Regex, Me, False)

	End Sub

	Private Function IReplacingCallback_Replacing(args As ReplacingArgs) As ReplaceAction Implements IReplacingCallback.Replacing
		' Group 1 of the match is used as the tag URL, so the session's pattern must capture it in
		' its first group.
		Dim url = args.Match.Groups(1).Value

		Dim value = Session.GetString(url, ContextID, 0)

		' A tag that yields no value is removed instead of being left in the document as literal
		' text.
		If value Is Nothing Then
			args.Replacement = String.Empty
		Else
			args.Replacement = value
		End If

		Return ReplaceAction.Replace
	End Function

End Class
