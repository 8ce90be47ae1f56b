' Serves report templates: creating, loading, updating, listing, deleting, finding references and
' exporting them. Lookups go through GetReport and GetScript, which turn a missing record into a
' ServiceException carrying an error code. ToReportDTO maps stored templates to transfer objects
' for the load and list calls. Rule reports are tied to a rule script, while other report types
' carry template file content whose extension is checked when added and must stay the same when
' saved. Export builds an engine from the template, optionally binds an entity and context values,
' and writes the output to a uniquely named file in the shared folder.
Imports Sydatra.Data.Entities
Imports Sydatra.Server.Services
Imports Sydatra.Services
Imports Sydatra.Services.Tasks
Imports LorroZa.Core
Imports LorroZa.Core.Reports
Imports LorroZa.Core.Rules
Imports LorroZa.Core.Settings
Imports LorroZa.Services
Imports System.IO

Namespace Services.Reports
    Friend NotInheritable Class ReportService
        Inherits ServiceHost(Of Global.LorroZa.Services.Reports.IReportService, ReportService)
        Implements Global.LorroZa.Services.Reports.IReportService

        ''' <summary>
        ''' Loads a template by id and throws ReportNotFound when none exists, so callers never
        ''' receive Nothing.
        ''' </summary>
        Private Shared Function GetReport(reportID As Integer) As ReportTemplate
            Dim report = PersistableBase(Of ReportTemplate, Integer).Load(reportID)
            If report Is Nothing Then Throw New ServiceException(Global.LorroZa.Services.Reports.IReportService.Error.ReportNotFound, My.Resources.REPORT_NOT_FOUND)
            Return report
        End Function

        ''' <summary>
        ''' Same pattern as GetReport, keyed by Guid, raising ScriptNotFound for an unknown script.
        ''' </summary>
        Private Shared Function GetScript(scriptID As Guid) As RuleScript
            Dim script = PersistableBase(Of RuleScript, Guid).Load(scriptID)
            If script Is Nothing Then Throw New ServiceException(Global.LorroZa.Services.Reports.IReportService.Error.ScriptNotFound, "Rule Script not found.")
            Return script
        End Function

        ''' <summary>
        ''' Returns a fresh path in the shared folder named by an upper-cased new GUID plus the
        ''' given extension, e.g. ".pdf" gives "&lt;folder&gt;\&lt;GUID&gt;.pdf". A GUID string has
        ''' no dot, so ChangeExtension only appends.
        ''' </summary>
        Private Shared Function GetSharedFilePath(ext As String) As String
            Dim dirSrc As String = SystemSetting.GetSharedFolder()

            ' With no shared folder configured there is nowhere to write, so WorkDirectoryNotSet
            ' is raised before touching the file system.
            If String.IsNullOrWhiteSpace(dirSrc) Then
                Throw New ServiceException(Global.LorroZa.Services.Reports.IReportService.Error.WorkDirectoryNotSet, "Application Work Directory is not set.")
            End If

            ' Creates any missing folders and does nothing if the folder already exists, so the
            ' later export write does not fail on a missing directory.
            Directory.CreateDirectory(dirSrc)
            Dim exportFile As String = Path.ChangeExtension(Guid.NewGuid().ToString().ToUpper(), ext)

            Return Path.Combine(dirSrc, exportFile)
        End Function

        ''' <summary>
        ''' Template content is read only when content is True, so list calls return metadata
        ''' without loading each template body.
        ''' </summary>
        Private Shared Function ToReportDTO(src As ReportTemplate, Optional content As Boolean = False) As Global.LorroZa.Services.Reports.ReportDTO
            Dim ret = New Global.LorroZa.Services.Reports.ReportDTO() With {
                .Id = src.Id,
                .Name = src.Name,
                .Description = src.Description,
                .EntityTypeId = src.EntityTypeID,
                .IsEnabled = src.IsEnabled,
                .IsHTML = src.IsHTML,
                .IsThemed = src.IsThemed,
                .ReportType = src.ReportType,
                .TemplateName = src.TemplateName,
                .CreatedBy = src.CreatedBy,
                .CreatedDate = src.CreatedDate,
                .ChangedBy = src.ChangedBy,
                .ChangedDate = src.ChangedDate
            }

            ' ScriptID and ScriptName stay unset for reports that have no script, such as
            ' file-based templates.
            If src.Script IsNot Nothing Then
                ret.ScriptID = src.Script.Id
                ret.ScriptName = src.Script.Name
            End If

            If content Then
                ret.TemplateContent = src.GetContent()
            End If

            Return ret
        End Function

        ''' <summary>
        ''' Validates the DTO, then fills either the script or the file content depending on the
        ''' requested report type, and persists.
        ''' </summary>
        <SessionOperation>
        Friend Function AddReport(src As Global.LorroZa.Services.Reports.ReportDTO) As ServiceResponse(Of Integer?) Implements Global.LorroZa.Services.Reports.IReportService.AddReport
            ReportValidator.Validate(src)
            Dim dest = New ReportTemplate(src.Name, src.Description) With {
                .EntityTypeID = src.EntityTypeId,
                .IsEnabled = src.IsEnabled,
                .IsThemed = src.IsThemed,
                .ReportType = src.ReportType
            }

            ' A rule report needs an existing script, and a missing ScriptID fails before the
            ' lookup.
            If src.ReportType = Global.LorroZa.Services.Reports.ReportType.Rule Then
                If Not src.ScriptID.HasValue Then Throw New ServiceException(Global.LorroZa.Services.Reports.IReportService.Error.ScriptRequired, "Rule Script is required.")
                dest.Script = GetScript(src.ScriptID.Value)
            Else
                ' Checks run in a fixed order: an extension must be present, then it must be
                ' supported (the bad extension is passed with the error), then content must be
                ' non-null.
                If Not Path.HasExtension(src.TemplateName) Then Throw New ServiceException(Global.LorroZa.Services.Reports.IReportService.Error.ExtensionRequired, My.Resources.REPORT_EXTENSION_REQUIRED)
                If Not ReportBase.HasValidExtension(src.TemplateName) Then Throw New ServiceException(Global.LorroZa.Services.Reports.IReportService.Error.ExtensionNotSupported, My.Resources.REPORT_EXTENSION_NOT_SUPPORTED, Path.GetExtension(src.TemplateName))
                If src.TemplateContent Is Nothing Then Throw New ServiceException(Global.LorroZa.Services.Reports.IReportService.Error.ContentRequired, My.Resources.REPORT_CONTENT_REQUIRED)
                ' Only the file name part is stored, so a client path such as
                ' "C:\tmp\invoice.docx" is saved as "invoice.docx".
                dest.TemplateName = Path.GetFileName(src.TemplateName)
                dest.SetContent(src.TemplateContent)
            End If

            ' The new Id is read after Persist, which is what returns it to the caller.
            dest.Persist()
            Return New ServiceResponse(Of Integer?)(dest.Id)
        End Function

        <SessionOperation>
        Friend Function LoadReport(reportID As Integer, content As Boolean) As ServiceResponse(Of Global.LorroZa.Services.Reports.ReportDTO) Implements Global.LorroZa.Services.Reports.IReportService.LoadReport
            Dim report = ReportService.ToReportDTO(ReportService.GetReport(reportID), content)
            Return New ServiceResponse(Of Global.LorroZa.Services.Reports.ReportDTO)(report)
        End Function

        <SessionOperation>
        Friend Function SaveReport(src As Global.LorroZa.Services.Reports.ReportDTO) As ServiceResponse Implements Global.LorroZa.Services.Reports.IReportService.SaveReport
            ' src.Id must have a value, because reading .Value on an empty nullable throws.
            Dim dest = ReportService.GetReport(src.Id.Value)

            dest.Name = src.Name
            dest.Description = src.Description
            dest.EntityTypeID = src.EntityTypeId
            dest.IsEnabled = src.IsEnabled
            dest.IsThemed = src.IsThemed

            If dest.ReportType = Global.LorroZa.Services.Reports.ReportType.Rule Then
                If Not src.ScriptID.HasValue Then Throw New ServiceException(Global.LorroZa.Services.Reports.IReportService.Error.ScriptRequired, "Rule Script is required.")
                dest.Script = GetScript(src.ScriptID.Value)
            ElseIf src.TemplateContent IsNot Nothing Then
                Dim extToAdd As String = Path.GetExtension(src.TemplateName)
                Dim extToUpdate As String = Path.GetExtension(dest.TemplateName)

                ' The extension must not change, compared ignoring case: ".DOCX" against ".docx"
                ' passes, ".pdf" against ".docx" raises ExtensionChanged.
                If Not String.Equals(extToAdd, extToUpdate, StringComparison.OrdinalIgnoreCase) Then Throw New ServiceException(Global.LorroZa.Services.Reports.IReportService.Error.ExtensionChanged, My.Resources.REPORT_EXTENSION_CHANGED)
                dest.TemplateName = Path.GetFileName(src.TemplateName)
                dest.SetContent(src.TemplateContent)
            End If

            Return ServiceResponse.OK
        End Function

        ''' <summary>
        ''' Hands the request to DeleteTask.Run and returns the resulting task description instead
        ''' of deleting inline.
        ''' </summary>
        <ServiceOperation>
        Friend Function DeleteReports(req As Global.LorroZa.Services.Reports.DeleteRequest) As ServiceResponse(Of TaskDTO) Implements Global.LorroZa.Services.Reports.IReportService.DeleteReports
            Dim task = DeleteTask.Run(req)
            Return New ServiceResponse(Of TaskDTO)(task)
        End Function

        ''' <summary>
        ''' Collects the canvas references to the report from the shared ReportReferenceCache.
        ''' </summary>
        <SessionOperation>
        Friend Function GetReferences(reportID As Integer) As ServiceResponse(Of Global.LorroZa.Services.Reports.ReportReferencesDTO) Implements Global.LorroZa.Services.Reports.IReportService.GetReferences
            Dim report = PersistableBase(Of ReportTemplate, Integer).Load(reportID)
            Dim refs = New Global.LorroZa.Services.Reports.ReportReferencesDTO()

            refs.FromCanvas = ReportReferenceCache.Instance.GetReferencesFromCanvas(report)

            Return New ServiceResponse(Of Global.LorroZa.Services.Reports.ReportReferencesDTO)(refs)
        End Function

        ''' <summary>
        ''' Lists HTML templates as DTOs without their content.
        ''' </summary>
        <SessionOperation>
        Friend Function ListHtmlReports() As ServiceResponse(Of Global.LorroZa.Services.Reports.ReportCollection) Implements Global.LorroZa.Services.Reports.IReportService.ListHtmlReports
            Dim rval = New Global.LorroZa.Services.Reports.ReportCollection()

            For Each template In ReportTemplate.ListHTML()
                rval.Add(ReportService.ToReportDTO(template))
            Next

            Return New ServiceResponse(Of Global.LorroZa.Services.Reports.ReportCollection)(rval)
        End Function

        ''' <summary>
        ''' Resolves the entity to its type and lists the templates for that type. An unknown entity
        ''' id yields an empty collection rather than an error.
        ''' </summary>
        <SessionOperation>
        Friend Function ListReports(entID As Integer) As ServiceResponse(Of Global.LorroZa.Services.Reports.ReportCollection) Implements Global.LorroZa.Services.Reports.IReportService.ListReports
            Dim rval = New Global.LorroZa.Services.Reports.ReportCollection()
            Dim ent = PersistableBase(Of EntityBase, Integer).Load(entID)

            If ent IsNot Nothing Then
                For Each template In ReportTemplate.List(ent.Type.Id)
                    rval.Add(ReportService.ToReportDTO(template))
                Next
            End If

            Return New ServiceResponse(Of Global.LorroZa.Services.Reports.ReportCollection)(rval)
        End Function

        <SessionOperation>
        Friend Function ExportReport(req As Global.LorroZa.Services.Reports.ExportReportRequest) As ServiceResponse(Of Global.LorroZa.Services.Reports.ExportReportResponse) Implements Global.LorroZa.Services.Reports.IReportService.ExportReport
            Dim report = ReportService.GetReport(req.ReportID.Value)

            ' This check runs before an engine is created, so a request limited to HTML fails
            ' early for other report types.
            If req.OnlyHTML AndAlso Not report.IsHTML Then Throw New ServiceException(Global.LorroZa.Services.Reports.IReportService.Error.ReportNotHTML, "Only HTML reports can be rendered.")
            Dim engine = ReportBase.CreateReport(report)

            If req.EntityID.HasValue Then
                Dim ent = PersistableBase(Of EntityBase, Integer).Load(req.EntityID.Value)
                If ent Is Nothing Then Throw New ServiceException(Global.LorroZa.Services.Reports.IReportService.Error.EntityNotFound, "Entity not found.")
                ' An inactive entity with the InActive flag set is reported as not active.
                ' Otherwise it is treated as being in the recycle bin.
                If Not ent.IsActive Then
                    If ent.InActive Then
                        Throw New ServiceException(Global.LorroZa.Services.Reports.IReportService.Error.EntityNotActive, "Entity is not active.")
                    Else
                        Throw New ServiceException(Global.LorroZa.Services.Reports.IReportService.Error.EntityInRecycleBin, "Entity is in the Recycle Bin.")
                    End If
                End If

                engine.SetContext(req.EntityID.Value)
            End If

            ' Context values are passed in, and report values read back, only for engines that
            ' implement IHtmlReport. Other engines ignore req.Values.
            Dim exportEngine = TryCast(engine, IHtmlReport)
            If exportEngine IsNot Nothing Then exportEngine.SetContextValues(req.Values)

            Dim exportName = engine.GetReportFileName()
            ' The engine's own file name supplies the extension, so the stored file gets the same
            ' extension as the name shown to the client.
            Dim exportExtension = Path.GetExtension(exportName)
            Dim exportPath = ReportService.GetSharedFilePath(exportExtension)

            Dim rval As New Global.LorroZa.Services.Reports.ExportReportResponse() With {
                .Name = report.Name,
                .IsThemed = report.IsThemed,
                .FilePath = exportPath,
                .FileName = exportName,
                .MimeType = engine.GetReportMimeType()
            }

            ' The file is written only after the response is built. Report values are read after
            ' Export, once the engine has run.
            engine.Export(rval.FilePath)
            If exportEngine IsNot Nothing Then rval.Values = exportEngine.GetReportValues()

            Return New ServiceResponse(Of Global.LorroZa.Services.Reports.ExportReportResponse)(rval)
        End Function

    End Class
End Namespace
