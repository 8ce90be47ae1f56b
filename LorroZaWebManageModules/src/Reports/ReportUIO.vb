' ReportArbiter connects report editing to the report service. OnLoad fetches a report by ID,
' OnCreate adds one and stores the returned id on the inner ReportUIO, and OnCommit saves changes.
' Before the create and commit calls, any newly uploaded template file is read from the uploads
' directory and attached to the DTO. Each service error is raised through RuleViolationManager.
Imports LorroZa.Services.Reports
Imports LorroZa.Web.UI.FeatureSets

Namespace Reports
    Public Class ReportArbiter
        Inherits Arbiter(Of ReportDTO, ReportUIO)

        Private _reportService As IReportService

        ''' <summary>
        ''' Each arbiter creates its own report service client, and all of its load, add and save
        ''' calls go through it.
        ''' </summary>
        Public Sub New()
            Me._reportService = New ReportServiceClient()
        End Sub

        ''' <summary>
        ''' Service errors surface as rule violations, in the same way as in OnCommit and
        ''' OnCreate.
        ''' </summary>
        Protected Overrides Function OnLoad() As Services.Reports.ReportDTO
            Dim report As ReportDTO = Nothing
            Dim response = _reportService.LoadReport(Me.ID, False)
            If response.HasError Then
                RuleViolationManager.Throw(response.Error)
            Else
                report = response.Data
            End If
            Return report
        End Function

        Protected Overrides Sub OnCommit(dto As Services.Reports.ReportDTO)
            ' A blank TemplateId means nothing new was uploaded, so the DTO's template name and
            ' content are left as they were. Otherwise the upload's bytes are fetched by that id.
            If (Not String.IsNullOrWhiteSpace(Me.InnerTarget.TemplateId)) Then
                dto.TemplateName = Me.InnerTarget.TemplateName
                dto.TemplateContent = Client.Shared.UploadsDirectory.GetFileAsByteArray(Me.InnerTarget.TemplateId)
            End If
            Dim response = _reportService.SaveReport(dto)
            If (response.HasError) Then
                RuleViolationManager.Throw(response.Error)
            End If
        End Sub

        Protected Overrides Sub OnCreate(dto As Services.Reports.ReportDTO)
            If (Not String.IsNullOrWhiteSpace(Me.InnerTarget.TemplateId)) Then
                dto.TemplateName = Me.InnerTarget.TemplateName
                dto.TemplateContent = Client.Shared.UploadsDirectory.GetFileAsByteArray(Me.InnerTarget.TemplateId)
            End If
            Dim response = _reportService.AddReport(dto)
            If (response.HasError) Then
                RuleViolationManager.Throw(response.Error)
            Else
                ' On success, the service's returned id is stored on the inner target.
                Me.InnerTarget.Id = response.Data
            End If
        End Sub

    End Class

    ''' <summary>
    ''' A plain data holder for one report. CreatedDate and ChangedDate are nullable and are turned
    ''' into text by the feature. TemplateId identifies a pending upload, not a stored template.
    ''' </summary>
    Public Class ReportUIO

        Public Property Id As Integer?

        Public Property Name As String

        Public Property Description As String

        Public Property EntityTypeId As Integer?

        Public Property IsEnabled As Boolean

        Public Property IsHTML As Boolean

        Public Property IsThemed As Boolean

        Public Property MimeType As String

        Public Property CreatedBy As String

        Public Property CreatedDate As Date?

        Public Property ChangedBy As String

        Public Property ChangedDate As Date?

        Public Property ReportType As ReportType

        Public Property ScriptID As Guid?

        Public Property ScriptName As String

        Public Property TemplateId As String

        Public Property TemplateName As String

    End Class
End Namespace
