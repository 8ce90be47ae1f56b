' Registers AutoMapper maps that convert service-layer data objects to the management modules' UI
' objects and back again. Each line in Configure adds the source-to-UI map with CreateMap and the
' matching UI-to-source map with ReverseMap. The maps go onto AutoMapper's static Mapper, so every
' later Mapper.Map call in the process shares them. One of them adds an inheritance rule for
' forms, and two copy a UI type onto itself.
Imports AutoMapper
Imports LorroZa.Services
Imports LorroZa.Web
Imports LorroZa.Web.Resources

''' <summary>
''' Provides its maps through the Configure override of the Sydatra.Client.Mapping base class and
''' keeps no state of its own.
''' </summary>
Public Class MappingRegistrar
	Inherits Sydatra.Client.Mapping

	''' <summary>
	''' No ForMember calls appear, so every map relies on AutoMapper's name matching: a property is
	''' copied only when source and destination share its name and a convertible type. A new pair of
	''' types needs its own line here before Mapper.Map can convert between them.
	''' </summary>
	Protected Overrides Sub Configure()

		' ReverseMap registers the UserUIO to UserDTO direction with the same name matching as the
		' forward map.
		Mapper.CreateMap(Of Services.Security.UserDTO, Security.UserUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Security.GroupDTO, Security.GroupUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Reports.ReportDTO, Reports.ReportUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Views.ViewDTO, Views.ViewUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Resources.FolderDTO, Resources.FolderUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Rules.RuleScriptDTO, Rules.RuleScriptUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Events.EventDTO, Events.EventUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Extensions.ExtensionDTO, Extensions.ExtensionUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Extensions.ColumnDTO, Extensions.ColumnUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Extensions.SelectionListDTO, Extensions.SelectionListUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Extensions.SelectionListItemDTO, Extensions.SelectionListItemUIO).ReverseMap()
		' The source comes from the Extensions service namespace and the destination from Views,
		' which shows that the pairing follows the types and not the namespaces.
		Mapper.CreateMap(Of Services.Extensions.SearchGroupDTO, Views.SearchGroupUIO).ReverseMap()
		Mapper.CreateMap(Of Services.DocumentTypes.DocumentTypeDTO, [Shared].Modules.DocumentTypes.DocumentTypeUIO).ReverseMap()
		' This EntityTypeDTO from DocumentTypes and the one from EntityTypes further down both map
		' to the same EntityTypeUIO. Each ReverseMap gives a separate map because the destination
		' DTO types differ, so the DTO that comes back depends on the type passed to Mapper.Map.
		Mapper.CreateMap(Of Services.DocumentTypes.EntityTypeDTO, [Shared].Modules.EntityTypes.EntityTypeUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Settings.SystemFlagsDTO, Settings.SystemFlagsUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Framework.LoginThemeDTO, [Shared].Modules.Framework.LoginThemeUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Tags.TagDTO, Tags.TagUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Expressions.ExpressionDTO, Tags.ExpressionUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Expressions.FolderExpressionDTO, Tags.FolderExpressionUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Expressions.ExpressionAssignmentDTO, Tags.FolderExpressionAssignmentUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Security.SyncSettingsDTO, Security.SyncSettingsUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Licensing.LicenseDTO, Licensing.LicenseUIO).ReverseMap()
		' The license property data object comes from the Sydatra.Services namespace, not from
		' this application's service layer.
		Mapper.CreateMap(Of Sydatra.Services.Licensing.LicensePropertyDTO, Licensing.LicensePropertyUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Licensing.LicensingSettingsDTO, Licensing.LicensingSettingsUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Licensing.LicensingEventDTO, Licensing.LicensingEventUIO).ReverseMap()
		' This is the second source type for EntityTypeUIO, beside the DocumentTypes.EntityTypeDTO
		' map above.
		Mapper.CreateMap(Of Services.EntityTypes.EntityTypeDTO, [Shared].Modules.EntityTypes.EntityTypeUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Explorer.Model.ExplorerModelNodeDTO, ExplorerModel.ExplorerModelNodeUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Explorer.Model.ExplorerFolderDTO, ExplorerModel.ExplorerFolderUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Explorer.Model.FormTypeDTO, ExplorerModel.FormTypeUIO).ReverseMap()
		' After ReverseMap the chain refers to the FormUIO to FormDTO map. Include makes that
		' direction check whether the source is a CanvasFormUIO and, if so, use the CanvasFormUIO
		' to CanvasFormDTO map, which the CanvasFormDTO line registers through its ReverseMap. The
		' FormDTO to FormUIO direction has no such inclusion.
		Mapper.CreateMap(Of Services.Explorer.Model.FormDTO, ExplorerModel.FormUIO).ReverseMap().Include(Of ExplorerModel.CanvasFormUIO, Services.Explorer.Model.CanvasFormDTO)()
		Mapper.CreateMap(Of Services.Explorer.Model.ViewFormDTO, ExplorerModel.ViewFormUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Explorer.Model.TabbedFormDTO, ExplorerModel.TabbedFormUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Explorer.Model.ListDataFormDTO, ExplorerModel.ListDataFormUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Explorer.Model.HtmlTemplateFormDTO, ExplorerModel.HtmlTemplateFormUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Explorer.Model.FileFolderFormDTO, ExplorerModel.FileFolderFormUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Explorer.Model.FileExplorerFormDTO, ExplorerModel.FileExplorerFormUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Explorer.Model.CustomFormDTO, ExplorerModel.CustomFormUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Explorer.Model.ContentListFormDTO, ExplorerModel.ContentListFormUIO).ReverseMap()
		' Its ReverseMap supplies the CanvasFormUIO to CanvasFormDTO map that the Include on the
		' FormDTO line points to.
		Mapper.CreateMap(Of Services.Explorer.Model.CanvasFormDTO, ExplorerModel.CanvasFormUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Explorer.Model.BuiltinViewFormDTO, ExplorerModel.BuiltinViewFormUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Variables.VariableDTO, SystemVariables.SystemVariableUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Processes.ProcessDTO, [Shared].Modules.Process.ProcessUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Processes.ProcessKeyDTO, [Shared].Modules.Process.ProcessKeyUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Processes.ProcessStageDTO, [Shared].Modules.Process.ProcessStageUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Processes.ProcessDecisionDTO, [Shared].Modules.Process.ProcessDecisionUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Processes.TargetStageDTO, [Shared].Modules.Process.TargetStageUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Resources.FileMetadataDTO, Resources.FileMetadataUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Resources.ResourceTreeNodeDTO, Resources.ResourceTreeNodeUIO).ReverseMap()
		' The source type has no DTO suffix but is mapped the same way, in both directions, by
		' matching names.
		Mapper.CreateMap(Of Services.EntityTypes.EntityTypeRelationships, EntityTypes.Relationships.EntityTypeRelationshipsUIO).ReverseMap()
		Mapper.CreateMap(Of Services.EntityTypes.EntityTypeNodeDTO, EntityTypes.Relationships.EntityTypeNodeUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Jobs.JobDTO, Jobs.JobUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Jobs.JobScheduleDTO, Jobs.JobScheduleUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Jobs.JobHistoryDTO, Jobs.JobHistoryUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Jobs.JobEventDTO, Jobs.JobEventUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Jobs.JobDataDTO, Jobs.JobDataUIO).ReverseMap()
		' Source and destination are the same class, so this map lets Mapper copy property values
		' from one JobNotificationUIO instance into another.
		Mapper.CreateMap(Of Modules.Jobs.JobNotificationUIO, Modules.Jobs.JobNotificationUIO).ReverseMap()
		' This is the same kind of self-copy map, for JobSettingsUIO.
		Mapper.CreateMap(Of Modules.Jobs.JobSettingsUIO, Modules.Jobs.JobSettingsUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Themes.ThemeDTO, [Shared].Modules.Themes.ThemeUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Themes.ThemeColorDTO, [Shared].Modules.Themes.ThemeColorUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Themes.CustomColorDTO, [Shared].Modules.Themes.CustomColorUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Rules.ScriptReferencesDTO, Rules.ScriptReferencesUIO).ReverseMap()
		' Canvas reference data from the Canvas service goes into the Rules UI namespace, next to
		' the script reference maps.
		Mapper.CreateMap(Of Services.Canvas.CanvasReferenceDTO, Rules.CanvasReferenceUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Rules.ScriptReferenceDTO, Rules.ScriptReferenceUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Rules.AuditHistoryDTO, Rules.AuditHistoryUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Rules.AuditEntryDTO, Rules.AuditEntryUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Rules.AuditContentDTO, Rules.AuditContentUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Canvas.DesignerDTO, Canvas.DesignerUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Personalization.WorkingSetItemDTO, Personalization.WorkingSetItemUIO).ReverseMap()
		Mapper.CreateMap(Of Services.Rules.RuleScriptTagDTO, Rules.RuleScriptTagUIO).ReverseMap()
	End Sub
End Class
