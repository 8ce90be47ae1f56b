' Edits a view's general settings, audit fields and visibility flags. SetInitializationData
' supplies a default template and the "templates" list that the TemplateId editor reads. Load
' copies the target into the properties, and Save writes back only the editable ones. The feature
' does not load whenever the arbiter's properties contain "designerOnly".
Imports LorroZa.Services
Imports LorroZa.Services.Queries
Imports LorroZa.Web.UI.FeatureSets
Imports Editors = LorroZa.Web.UI.FeatureSets.Editors
Imports Modifiers = LorroZa.Web.UI.FeatureSets.Editors.Modifiers

Namespace Views
<ResourceResolvers.ResourceAssignment(GetType(LorroZa.Web.Resources.Features), "View")>
Public Class ViewGeneralFeature
    Inherits Feature(Of ViewUIO)

    Sub New(parent As TargetContext)
        MyBase.New(parent)
    End Sub

    ''' <summary>
    ''' The strings in Lock and Ignore match the names of the IsCreate and IsBuiltInView methods
    ''' further down, so renaming either method means changing the strings too.
    ''' </summary>
    <Modifiers.Order(1)>
    <Modifiers.Lock("IsCreate", False)>
    <Modifiers.Required>
    <Editors.ListEditor("templates")>
    Public Property TemplateId As Integer?

    <Modifiers.Order(2)>
    <Modifiers.Required()>
    <Editors.StringEditor(max:=50)>
    Public Property Name As String

    <Modifiers.Order(3)>
    <Modifiers.Lock("IsBuiltInView", True)>
    <Editors.StringEditor(max:=50)>
    <Modifiers.MapErrorCodes(4,0)>
    Public Property CustomID As String

    <Modifiers.Order(4)>
    <Editors.StringEditor(max:=50)>
    Public Property Category As String

    <Modifiers.Order(5)>
    <Editors.TextAreaEditor(max:=1000)>
    Public Property Description As String

    ''' <summary>
    ''' This property has no editor attribute. Load fills it and IsBuiltInView reads it, but Save
    ''' never writes it back.
    ''' </summary>
    Public Property IsBuiltIn As Boolean

    <Modifiers.Order(1)>
    <Modifiers.Ignore("IsBuiltInView", True)>
    <Editors.BooleanEditor()>
    Public Property IsPublic As Boolean

    <Modifiers.Order(2)>
    <Modifiers.Ignore("IsBuiltInView", True)>
    <Editors.BooleanEditor()>
    Public Property IsShortcut As Boolean

    ''' <summary>
    ''' Save skips the four audit fields below, so their values here never reach the target.
    ''' </summary>
    <Modifiers.Order(1)>
    <Modifiers.Lock()>
    <Modifiers.Ignore("IsCreate", True)>
    <Editors.StringEditor()>
    Public Property CreatedBy As String

    <Modifiers.Order(2)>
    <Modifiers.Lock()>
    <Modifiers.Ignore("IsCreate", True)>
    <Editors.StringEditor()>
    Public Property CreatedDate As String

    <Modifiers.Order(3)>
    <Modifiers.Lock()>
    <Modifiers.Ignore("IsCreate", True)>
    <Editors.StringEditor()>
    Public Property ChangedBy As String

    <Modifiers.Order(4)>
    <Modifiers.Lock()>
    <Modifiers.Ignore("IsCreate", True)>
    <Editors.StringEditor()>
    Public Property ChangedDate As String

    Protected Overrides Sub SetInitializationData(data As Dictionary(Of String, Object))
        ' only query for the default this first time. Every progressive time after will save the value
        If Not Target.TemplateId.HasValue Then
            Dim response = New QueryServiceClient().GetEntityTemplateID()
            ' A failure here is raised, while GetTemplateList yields an empty list on error.
            If response.HasError Then RuleViolationManager.Throw(response.Error)
            TemplateId = response.Data
        End If

        ' The "templates" key must match the name in the ListEditor attribute on TemplateId.
        data.Add("templates", GetTemplateList())
    End Sub

    Public Overrides Sub Load()
        Category = Target.Category
        ChangedBy = Target.ChangedBy
        ' An empty Date? turns into an empty string, so a missing date shows as blank.
        ChangedDate = Target.ChangedDate.ToString()
        CreatedBy = Target.CreatedBy
        CreatedDate = Target.CreatedDate.ToString()
        CustomID = Target.CustomId
        Description = Target.Description
        IsBuiltIn = Target.IsBuiltIn
        IsPublic = Target.IsPublic
        IsShortcut = Target.IsShortcut
        Name = Target.Name
        TemplateId = Target.TemplateId
    End Sub

    Public Overrides Sub Save()
        Target.Category = Category
        Target.CustomId = CustomID
        Target.Description = Description
        Target.IsPublic = IsPublic
        Target.IsShortcut = IsShortcut
        Target.Name = Name
        Target.TemplateId = TemplateId
    End Sub

    Public Overrides Function MeetsLoadConditions() As Boolean
        Dim properties = Arbiter.Properties
        Dim value As Object = False
        ' Only the presence of "designerOnly" matters, so even a False value under that key stops
        ' this feature loading.
        Return Not properties.TryGetValue("designerOnly", value)
    End Function

    Public Function IsBuiltInView() As Boolean
        Return IsBuiltIn
    End Function

    Public Function IsCreate() As Boolean
        Return Arbiter.IsCreateRequired()
    End Function

    Private Function GetTemplateList() As List(Of Editors.ListItem)
        Dim list As New List(Of Editors.ListItem)

        Dim response = New QueryServiceClient().GetTemplates()
        ' On error the list is left empty, so the template picker shows no choices instead of
        ' failing.
        If Not response.HasError Then
            For Each item In response.Data
                list.Add(New Editors.ListItem(item.Name, item.Id))
            Next
        End If

        Return list
    End Function

End Class
End Namespace
