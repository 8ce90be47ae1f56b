' Handles bulk operations on entities for users who pass the Management check of the
' RequiresPrivilege attribute, which runs before every action. GetEntityTypes lists the entity
' types the service reports as manageable, each with the view state ID of its view. The other
' three actions take a list of entity IDs and start a status change, a tag update or a batch
' script run. Those three return only a TaskStart wrapping the started task's ID, not a finished
' result, and every service error goes to RuleViolationManager.Throw.
Imports System.Web.Mvc
Imports Sydatra.Client.Tasks
Imports Sydatra.Client.Web.Serialization
Imports Sydatra.Services
Imports Sydatra.Services.Tasks
Imports LorroZa.Models
Imports LorroZa.Services.EntityTypes
Imports LorroZa.Services.Entities
Imports LorroZa.Services.Rules

<RequiresPrivilege(RequiresPrivilege.MANAGEMENT)>
Public Class EntityManagementController
    Inherits ManageAreaController

    '***********************************************************************************************************
    'Variables
    '***********************************************************************************************************
    Private _entityTypeService As IEntityTypeService
    Private _entityService As IEntityService
    Private _ruleService As IRuleService

    '***********************************************************************************************************
    'Constructor
    '***********************************************************************************************************
    Public Sub New()
        MyBase.New

        _entityTypeService = New EntityTypeServiceClient
        _entityService = New EntityServiceClient
        _ruleService = New RuleServiceClient
    End Sub

    '***********************************************************************************************************
    'Functions
    '***********************************************************************************************************
    <HttpGet()> _
    Public Function GetEntityTypes() As ActionResult
        Return JsonNetResult.GetResult(Me.GetManageableEntityTypes)
    End Function

    <HttpPost()> _
    Public Function ChangeStatus(ByVal ids As List(Of Integer), ByVal status As Integer) As ActionResult
        ' status comes from the client as an integer. Exactly 1 means active, and any other value,
        ' such as 0 or 2, sets Active to False.
        Dim response = _entityService.SetStatus(New SetStatusRequest With {.EntityIds = ids, .Active = status = 1})

        If response.HasError Then RuleViolationManager.Throw(response.Error)

        Return JsonNetResult.GetResult(New TaskStart(response.Data.TaskID))
    End Function

    <HttpPost()> _
    Public Function ChangeTags(ByVal ids As List(Of Integer), ByVal add As List(Of String), ByVal remove As List(Of String)) As ActionResult
        ' Missing add or remove lists are swapped for empty collections. A call that only adds
        ' tags therefore sends an empty TagsRemoved instead of Nothing.
        add = If(add Is Nothing, New Sydatra.Services.Collections.StringCollection(), add)
        remove = If(remove Is Nothing, New Sydatra.Services.Collections.StringCollection(), remove)

        ' Each list is copied into the service's collection types, so all the listed entities
        ' receive every addition and removal in one request.
        Dim response = _entityService.UpdateTags(New UpdateTagsRequest With {.EntityIDs = New Sydatra.Services.Collections.IntegerCollection(ids), .TagsAdded = New Sydatra.Services.Collections.StringCollection(add), .TagsRemoved = New Sydatra.Services.Collections.StringCollection(remove)})

        If response.HasError Then RuleViolationManager.Throw(response.Error)

        Return JsonNetResult.GetResult(New TaskStart(response.Data.TaskID))
    End Function

    <HttpPost()> _
    Public Function RunScript(ByVal ids As List(Of Integer), ByVal scriptId As System.Nullable(Of Guid)) As ActionResult
        ' scriptId may be Nothing and is passed on as it is; the rule service decides what runs in
        ' that case.
        Dim response = _ruleService.BatchExecuteRules(New BatchExecuteRequest With {.EntityIDs = New Sydatra.Services.Collections.IntegerCollection(ids), .ScriptID = scriptId})

        If response.HasError Then RuleViolationManager.Throw(response.Error)

        Return JsonNetResult.GetResult(New TaskStart(response.Data.TaskID))
    End Function

    '***********************************************************************************************************
    'Methods
    '***********************************************************************************************************
    Private Function GetManageableEntityTypes() As List(Of Object)
        Dim list As New List(Of Object)
        ' ListManageable is called once per request, and an error stops the listing before any
        ' item is built.
        Dim entityTypeResponse = _entityTypeService.ListManageable()

        If entityTypeResponse.HasError Then RuleViolationManager.Throw(entityTypeResponse.Error)

        For Each entityType As Services.EntityTypes.EntityTypeDTO In entityTypeResponse.Data
            ' Each DTO becomes an anonymous object with camel-case keys for the JSON reply. ViewID
            ' is nullable and its Value is read, so every manageable type must carry a view ID for
            ' its view state ID to be looked up.
            list.Add(New With {
                     Key .id = entityType.ID,
                     Key .name = entityType.Name,
                     Key .icon = entityType.Icon,
                     Key .description = entityType.Description,
                     Key .customId = entityType.CustomID,
                     Key .viewId = entityType.ViewID,
                     Key .viewStateId = QueryUtility.GetViewStateId(entityType.ViewID.Value, False)
                     })
        Next

        Return list
    End Function
End Class
