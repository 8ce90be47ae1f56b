' Exposes the report operations of IReportService through a client that implements the same
' interface it forwards to. Each method builds a lambda that calls the matching member on a
' service instance and passes it to the inherited Invoke, whose result is returned unchanged.
' Arguments are captured by the lambda, not checked or altered here. The methods share no state of
' their own and need no particular call order.
Imports Sydatra.Services
Imports Sydatra.Services.Tasks
Imports LorroZa.Services.Resources

Namespace Reports
	
	Public NotInheritable Class ReportServiceClient
		Inherits ServiceClient(Of IReportService)
		Implements IReportService

		Public Function AddReport(report as ReportDTO) As ServiceResponse(Of System.Nullable(Of Integer)) Implements IReportService.AddReport
			Return [Invoke](Of ServiceResponse(Of System.Nullable(Of Integer)))(Function(ByVal service As IReportService) service.AddReport(report))
		End Function

		''' <summary>
		''' Reports are identified by Integer elsewhere, but the DeleteRequest imported from
		''' Resources carries Guid IDs in ResourceIDs. The response wraps a TaskDTO rather than a
		''' direct result.
		''' </summary>
		Public Function DeleteReports(req as DeleteRequest) As ServiceResponse(Of TaskDTO) Implements IReportService.DeleteReports
			Return [Invoke](Of ServiceResponse(Of TaskDTO))(Function(ByVal service As IReportService) service.DeleteReports(req))
		End Function

		Public Function ExportReport(req as ExportReportRequest) As ServiceResponse(Of ExportReportResponse) Implements IReportService.ExportReport
			Return [Invoke](Of ServiceResponse(Of ExportReportResponse))(Function(ByVal service As IReportService) service.ExportReport(req))
		End Function

		Public Function GetReferences(reportID as Integer) As ServiceResponse(Of ReportReferencesDTO) Implements IReportService.GetReferences
			Return [Invoke](Of ServiceResponse(Of ReportReferencesDTO))(Function(ByVal service As IReportService) service.GetReferences(reportID))
		End Function

		Public Function ListHtmlReports() As ServiceResponse(Of ReportCollection) Implements IReportService.ListHtmlReports
			Return [Invoke](Of ServiceResponse(Of ReportCollection))(Function(ByVal service As IReportService) service.ListHtmlReports())
		End Function

		Public Function ListReports(entID as Integer) As ServiceResponse(Of ReportCollection) Implements IReportService.ListReports
			Return [Invoke](Of ServiceResponse(Of ReportCollection))(Function(ByVal service As IReportService) service.ListReports(entID))
		End Function

		''' <summary>
		''' Both arguments are captured as given, so the content flag reaches the service unchanged.
		''' </summary>
		Public Function LoadReport(reportID as Integer,  [content] as Boolean) As ServiceResponse(Of ReportDTO) Implements IReportService.LoadReport
			Return [Invoke](Of ServiceResponse(Of ReportDTO))(Function(ByVal service As IReportService) service.LoadReport(reportID, [content]))
		End Function

		Public Function SaveReport(report as ReportDTO) As ServiceResponse Implements IReportService.SaveReport
			Return [Invoke](Of ServiceResponse)(Function(ByVal service As IReportService) service.SaveReport(report))
		End Function

	End Class


End Namespace
