' Serves the data model management screens. Index hands the client the view state IDs for the
' extension and extension column lists. The two delete actions forward deletions to the extension
' and column services and share one two-step protocol: a first call that would remove stored data
' gets a JSON requiresConfirmation reply instead of a failure, and a later call carrying the
' confirmation goes through. Other service errors are handed to RuleViolationManager.Throw, and a
' successful delete answers with a bare 200 and no body.
Imports System.Web.Mvc
Imports Sydatra.Client.Web.Serialization
Imports LorroZa.Models
Imports LorroZa.Services.Extensions
Imports System.Net
Imports Sydatra.Services
Imports Sydatra.Services.Tasks
Imports Sydatra.Client.Tasks
Imports LorroZa.Client.Shared
Imports LorroZa.Services.EntityTypes

Public Class DataModelController
    Inherits ManageAreaController

    '***********************************************************************************************************
    'Variables
    '***********************************************************************************************************
    Private ReadOnly _extensionService As IExtensionService
    Private ReadOnly _columnService As IColumnService

    '***********************************************************************************************************
    'Constructor
    '***********************************************************************************************************
    Public Sub New()
        MyBase.New

        ' Each controller instance creates its own service clients in the constructor, and every
        ' action uses them.
        _extensionService = New ExtensionServiceClient
        _columnService = New ColumnServiceClient
    End Sub

    '***********************************************************************************************************
    'Functions
    '***********************************************************************************************************
    <HttpGet()> _
    Public Function Index(ByVal id As String) As ActionResult
        ' Only an id equal to "list" sets isList; Nothing or "" gives False, because VB string
        ' equality treats Nothing as an empty string.
        Dim list As Boolean = (id = "list")

        Return JsonNetResult.GetResult(New With {Key .isList = list, Key .tablesViewStateId = QueryUtility.GetViewStateId("Extensions"), Key .columnsViewStateId = QueryUtility.GetViewStateId("ExtensionColumns")})
    End Function

    <HttpDelete()> _
    Public Function DeleteExtension(ByVal id As Integer, ByVal confirmation As Boolean) As ActionResult
        Dim result As ActionResult = Nothing
        ' The confirmation flag is passed through untouched, so the service alone decides whether
        ' existing data blocks the delete.
        Dim response = _extensionService.DeleteExtension(id, confirmation)

        If response.HasError Then
            ' ExtensionHasData is answered with requiresConfirmation instead of being thrown, so
            ' the client can repeat the call with confirmation True.
            If response.Error.Code = IExtensionService.Error.ExtensionHasData Then
                result = New JsonNetResult() With {.Data = New With {Key .requiresConfirmation = True}}
            Else
                RuleViolationManager.Throw(response.Error)
            End If
        Else
            result = New HttpStatusCodeResult(HttpStatusCode.OK)
        End If

        Return result
    End Function

    <HttpDelete()> _
    Public Function DeleteExtensionColumn(ByVal ids As List(Of Integer), ByVal confirmation As Integer?) As ActionResult
        Dim result As ActionResult = Nothing
        Dim request As New DeleteColumnsRequest With {.Confirmation = confirmation}
        Dim response As ServiceResponse = Nothing

        ' The posted IDs are copied one by one into the request's own ColumnIDs collection, which
        ' the request object supplies, since it is never assigned here.
        ids.ForEach(Sub(id) request.ColumnIDs.Add(id))
        response = _columnService.DeleteColumns(request)

        If response.HasError Then
            ' For columns, ColumnHasData signals confirmation. The confirmation value and affected
            ' names from the error tags go back so the client can send that value again.
            If response.Error.Code = IColumnService.Error.ColumnHasData Then
                ' Casting the tag values to Object lets the anonymous reply carry them in whatever
                ' shape the service stored them. A client that leaves confirmation as Nothing on
                ' its first call gets this reply.
                result = New JsonNetResult() With {.Data = New With {Key .confirmation = CType(response.Error.Tags("confirmation"), Object), Key .names = CType(response.Error.Tags("names"), Object), Key .requiresConfirmation = True}}
            Else
                RuleViolationManager.Throw(response.Error)
            End If
        Else
            result = New HttpStatusCodeResult(HttpStatusCode.OK)
        End If

        Return result
    End Function
End Class
