' Edits a report's general settings and read-only audit details. Load copies the target's fields
' in and turns its dates into text; Save writes back only the editable fields.
' SetInitializationData supplies the option lists for the type and entity-type pickers. The
' attributes name predicate methods by string, so renaming them means updating the strings too.
' Those predicates show the script picker only for rule-script reports, the template upload only
' for template reports, and IsThemed only for themable reports.
Imports LorroZa.Services.EntityTypes
Imports LorroZa.Web.Resources
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Reports
    <ResourceAssignment(GetType(Features), "Report")>
    Public Class ReportGeneralFeature
        Inherits Feature(Of ReportUIO)

        Public Sub New(ByVal parent As TargetContext)
            MyBase.New(parent)
        End Sub

        <Order(0)>
        <Category("General")>
        <Lock("IsCreateRequired", False)>
        <OnChangePostback(False)>
        <ListEditor("reportTypes")>
        Public Property ReportType As ReportType

        <Order(1)>
        <Required()>
        <StringEditor(Max:=255)>
        Public Property Name As String

        <Order(2)>
        <TextAreaEditor(Max:=1000)>
        Public Property Description As String

        <Order(3)>
        <Category("General")>
        <Required("IsRuleScriptReport", True)>
        <Ignore("IsRuleScriptReport", False)>
        <Label("Rule Script")>
        <RuleScriptSelectorEditor("ScriptName")>
        Public Property ScriptID As Guid?
        ''' <summary>
        ''' Holds the display name for ScriptID; the selector editor attribute names this property
        ''' as its text field.
        ''' </summary>
        Public Property ScriptName As String

        <Order(3)>
        <OnChangePostback(False)>
        <Required("IsTemplateReportRequired", True)>
        <Ignore("IsTemplateReport", False)>
        <FileUploadEditor(FileNameProperty:="templateName")>
        <RegularExpression("^.*\.(docx|xlsm|xlsx|xml)$", CaseInsensitive:=True, ErrorMessage:="Templates with this file extension are not supported.")>
        Public Property TemplateId As String
        ''' <summary>
        ''' Holds the uploaded file's name; the FileNameProperty value on TemplateId points here,
        ''' and IsThemable reads it.
        ''' </summary>
        Public Property TemplateName As String

        <Order(1)>
        <BooleanEditor()>
        Public Property IsEnabled As Boolean
        <Order(2)>
        <Ignore("IsThemable", False)>
        <BooleanEditor()>
        Public Property IsThemed As Boolean
        <Order(3)>
        <ListEditor("entityTypes")>
        Public Property EntityTypeId As Integer?

        <Order(1)>
        <Lock()>
        <Ignore("IsCreate", True)>
        <IntegerEditor()>
        Public Property Id As Integer?

        <Order(2)>
        <Lock()>
        <Ignore("IsCreate", True)>
        <StringEditor()>
        Public Property CreatedBy As String

        <Order(3)>
        <Lock()>
        <Ignore("IsCreate", True)>
        <StringEditor()>
        Public Property CreatedDate As String

        <Order(4)>
        <Lock()>
        <Ignore("IsCreate", True)>
        <StringEditor()>
        Public Property ChangedBy As String

        <Order(5)>
        <Lock()>
        <Ignore("IsCreate", True)>
        <StringEditor()>
        Public Property ChangedDate As String

        ''' <summary>
        ''' The keys entityTypes and reportTypes must match the strings given to the ListEditor
        ''' attributes on EntityTypeId and ReportType.
        ''' </summary>
        Protected Overrides Sub SetInitializationData(data As Dictionary(Of String, Object))
            data.Add("entityTypes", GetEntityTypesList())
            data.Add("reportTypes", GetReportTypesList())
        End Sub

        ''' <summary>
        ''' Hands back the target's Id under the key id as the feature's result.
        ''' </summary>
        Public Overrides Function GetResultData() As Dictionary(Of String, Object)
            Return New Dictionary(Of String, Object) From {{"id", Target.Id}}
        End Function

        ''' <summary>
        ''' TemplateId is not loaded, so it stays empty unless a file is uploaded during this edit.
        ''' The arbiter checks for that to decide whether to attach new template content.
        ''' </summary>
        Public Overrides Sub Load()
            With Target
                Me.ChangedBy = .ChangedBy
                Me.ChangedDate = DateToString(.ChangedDate)
                Me.CreatedBy = .CreatedBy
                Me.CreatedDate = DateToString(.CreatedDate)
                Me.Description = .Description
                Me.EntityTypeId = .EntityTypeId
                Me.Id = .Id
                Me.IsEnabled = .IsEnabled
                Me.IsThemed = .IsThemed
                Me.Name = .Name
                Me.ReportType = .ReportType
                Me.ScriptID = .ScriptID
                Me.ScriptName = .ScriptName
                Me.TemplateName = .TemplateName
            End With
        End Sub

        ''' <summary>
        ''' Id, CreatedBy, CreatedDate, ChangedBy and ChangedDate are not written back; they are
        ''' locked and shown for display only.
        ''' </summary>
        Public Overrides Sub Save()
            With Target
                .Description = Me.Description
                .EntityTypeId = Me.EntityTypeId
                .IsEnabled = Me.IsEnabled
                .IsThemed = Me.IsThemed
                .Name = Me.Name
                .ReportType = Me.ReportType
                .ScriptID = Me.ScriptID
                .TemplateId = Me.TemplateId
                .TemplateName = Me.TemplateName
            End With
        End Sub

        ''' <summary>
        ''' A missing date becomes an empty string. With no format, the date's default ToString is
        ''' used; otherwise the given format string is applied.
        ''' </summary>
        Private Function DateToString(value As Date?, Optional format As String = Nothing) As String
            Dim result As String = ""
            If value.HasValue Then
                If (format IsNot Nothing) Then
                    result = value.Value.ToString(format)
                Else
                    result = value.Value.ToString
                End If
            End If
            Return result
        End Function

        ''' <summary>
        ''' On a service error, the error goes to the arbiter and the list comes back empty.
        ''' Otherwise the list starts with an All item that has no value, followed by one item per
        ''' explorable entity type, keyed by its ID.
        ''' </summary>
        Private Function GetEntityTypesList() As List(Of ListItem)
            Dim svc As Services.EntityTypes.IEntityTypeService = New Services.EntityTypes.EntityTypeServiceClient
            Dim response As Sydatra.Services.ServiceResponse(Of Services.EntityTypes.EntityTypeCollection) = svc.ListExplorable()
            Dim list As New List(Of ListItem)
            If response.HasError Then
                Me.Arbiter.Errors.AddError(response.Error)
            Else
                list.Add(New ListItem("All"))
                For Each entity In response.Data
                    list.Add(New ListItem(entity.Name, entity.ID))
                Next
            End If
            Return list
        End Function

        Private Function GetReportTypesList() As List(Of ListItem)
            Dim list As New List(Of ListItem)
            list.Add(New ListItem("Template", ReportType.Template))
            list.Add(New ListItem("Rule Script", ReportType.RuleScript))
            Return list
        End Function

        Private Function IsCreate() As Boolean
            Return Me.Arbiter.IsCreateRequired()
        End Function

        Private Function IsTemplateReport() As Boolean
            Return (Target.ReportType = ReportType.Template)
        End Function

        ''' <summary>
        ''' Makes the template upload mandatory only when a template report is being created. When
        ''' editing, the field may be left empty, and the arbiter's commit then attaches no template
        ''' content.
        ''' </summary>
        Private Function IsTemplateReportRequired() As Boolean
            Return (Target.ReportType = ReportType.Template AndAlso Me.IsCreateRequired())
        End Function

        Private Function IsRuleScriptReport() As Boolean
            Return (Target.ReportType = ReportType.RuleScript)
        End Function

        ''' <summary>
        ''' Themable means a rule-script report, or a template whose name ends in .xml in any case.
        ''' For example, Summary.XML qualifies, Summary.xlsx does not, and a missing name does not.
        ''' </summary>
        Private Function IsThemable() As Boolean
            Return Me.IsRuleScriptReport OrElse (Me.TemplateName IsNot Nothing AndAlso Me.TemplateName.ToLower().EndsWith(".xml"))
        End Function

    End Class
End Namespace
