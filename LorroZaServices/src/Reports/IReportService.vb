' Defines the report contract for adding, loading, saving, listing, exporting and deleting
' reports, together with the ReportType enum. Reports have Integer IDs: AddReport returns one as
' Integer?, and LoadReport and GetReferences take one back. DeleteReports returns a TaskDTO rather
' than a direct result.
Imports Sydatra.Services
Imports Sydatra.Services.Tasks

Namespace Reports

   <ServiceModel.ServiceContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
   Public Interface IReportService

      ''' <summary>
      ''' Members are numbered from 0 in declaration order, so ReportNotHTML is 14, and inserting a
      ''' member renumbers every member after it.
      ''' </summary>
      Enum [Error]
         ContentRequired
         ExtensionChanged
         ExtensionNotSupported
         ExtensionRequired
         ReportNotFound
         WorkDirectoryNotSet
         ReportInUse
         EntityNotFound
         EntityNotActive
         EntityInRecycleBin
         InvalidName
         InvalidDescription
         ScriptRequired
         ScriptNotFound
         ReportNotHTML
      End Enum

      <ServiceModel.OperationContract>
      Function AddReport(report As ReportDTO) As ServiceResponse(Of Integer?)

      <ServiceModel.OperationContract>
      Function DeleteReports(req As DeleteRequest) As ServiceResponse(Of TaskDTO)

      <ServiceModel.OperationContract>
      Function LoadReport(reportID As Integer, content As Boolean) As ServiceResponse(Of ReportDTO)

      <ServiceModel.OperationContract>
      Function SaveReport(report As ReportDTO) As ServiceResponse

      <ServiceModel.OperationContract>
      Function GetReferences(reportID As Integer) As ServiceResponse(Of ReportReferencesDTO)

      <ServiceModel.OperationContract>
      Function ListHtmlReports() As ServiceResponse(Of ReportCollection)

      <ServiceModel.OperationContract>
      Function ListReports(entID As Integer) As ServiceResponse(Of ReportCollection)

      <ServiceModel.OperationContract>
      Function ExportReport(req As ExportReportRequest) As ServiceResponse(Of ExportReportResponse)

   End Interface

   ''' <summary>
   ''' Aliases share their target's value, so ReportType.HTML = ReportType.Rules is True, and
   ''' ToString on value 1 is not guaranteed to give RuleScript.
   ''' </summary>
   Public Enum ReportType
      Template
      RuleScript
      ' Other names that the callers use: a rule script's report is an HTML report.
      HTML = RuleScript
      Compiled = Template
      Rule = RuleScript
      Rules = RuleScript
   End Enum

End Namespace
