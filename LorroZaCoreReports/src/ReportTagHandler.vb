' Answers data tags under the "report" key with fields of the report template passed to the
' constructor: its id, name, description or template name.
Imports LorroZa.Core.DataTags
Imports Sydatra.Data.Entities

Friend NotInheritable Class ReportTagHandler
	Inherits DataTagHandler

#Region "DataTagHandler Implementation"

	Private Report As ReportTemplate

	Protected Overrides ReadOnly Property Keys As IEnumerable(Of String)
		Get
			Return {"report"}
		End Get
	End Property

	Friend Sub New(report As ReportTemplate)
		Me.Report = report
	End Sub

	Public Overrides Function GetData(path As DataTagPath) As Object
		' A bare "report" tag with no further key yields the name, "desc" is an alias for
		' description, and any other key throws.
		If Not path.HasNext Then Return Report.Name

		Select Case path.GetNextKey()
			Case "id" : Return Report.Id
			Case "name" : Return Report.Name
			Case "description", "desc" : Return Report.Description
			Case "template" : Return Report.TemplateName
			Case Else : Throw UnknownKey(path)
		End Select
	End Function

#End Region

End Class
