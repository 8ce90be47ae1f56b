Imports System.Web.Mvc
Imports AutoMapper
Imports Sydatra.Client
Imports Sydatra.Services
Imports LorroZa.Services
Imports LorroZa.Services.Explorer
Imports LorroZa.Web.Hub.Explorer

Public Class ExplorerController
    Inherits HubAreaController

    ''' <summary>
    ''' The service client is shared by all actions of this controller instance.
    ''' </summary>
    Private m_explorerService As IExplorerService = New ExplorerServiceClient

    ''' <summary>
    ''' tid becomes the request's entity ID and eid the folder ID; unlike GetExplorer, this action
    ''' renders the full Explorer view instead of returning JSON.
    ''' </summary>
    Function Index(tid As Integer, Optional eid As String = Nothing) As ActionResult
        Dim request As New ExplorerRequest
        request.EntityID = tid
        request.FolderID = eid

        Dim response = m_explorerService.GetExplorer(request)
        ' Explorer errors go through HandleExplorerError, which turns known codes into specific
        ' exceptions, instead of the generic RuleViolationManager path used by GetContent and
        ' GetExplorerNodes.
        If response.HasError Then
            HandleExplorerError(response.Error)
        End If

        Dim data = Mapper.Map(Of ExplorerUIO)(response.Data)
        Return View("~/Views/Explorer/Explorer.vbhtml", data)
    End Function

    <HttpGet>
    Function GetContent(entityId As Integer, folderId As Integer) As ActionResult
        Dim response = m_explorerService.GetContent(entityId, folderId)
        If response.HasError Then
            RuleViolationManager.Throw(response.Error)
        End If

        Dim uio = Mapper.Map(Of ExplorerContentUIO)(response.Data)
        Return JsonNet(uio)
    End Function

    <HttpPost>
    Function GetExplorer(args As GetExplorerArgs) As ActionResult
        Dim request As New ExplorerRequest
        request.EntityID = args.entityId
        request.IncludeTabs = args.includeTabs
        request.FolderID = args.folderId
        ' expanded starts as an empty list in GetExplorerArgs, so the collection built here is
        ' empty rather than Nothing unless the list is replaced.
        request.Expanded = New Sydatra.Services.Collections.IntegerCollection(args.expanded)

        Dim response = m_explorerService.GetExplorer(request)
        If response.HasError Then
            HandleExplorerError(response.Error)
        End If

        Dim data = Mapper.Map(Of ExplorerUIO)(response.Data)

        Return JsonNet(data)
    End Function

    <HttpPost>
    Function GetExplorerNodes(entityId As Integer, folderId As Integer, includeTabs As Boolean) As ActionResult
        Dim request As New ExplorerNodesRequest
        request.EntityID = entityId
        request.IncludeTabs = includeTabs
        request.FolderID = folderId

        Dim response = m_explorerService.GetExplorerNodes(request)

        If response.HasError Then
            RuleViolationManager.Throw(response.Error)
        End If

        Dim uio = Mapper.Map(Of ExplorerNodeCollectionUIO)(response.Data)
        Return JsonNet(uio)
    End Function

    ''' <summary>
    ''' NotFound, Unathorized, Inactive and RecycleBin each raise their own resource exception; any
    ''' other code falls back to RuleViolationManager.Throw.
    ''' </summary>
    Private Sub HandleExplorerError(err As ServiceError)
        Select Case err.Code
            Case ExplorerDtoError.NotFound
                Throw New Client.Shared.ResourceNotFoundException

            Case ExplorerDtoError.Unathorized
                Throw New Client.Shared.ResourceUnauthorizedException

            Case ExplorerDtoError.Inactive
                ' Inactive and RecycleBin errors carry the error's "Type" tag into the exception.
                Throw New Client.Shared.ResourceInactiveException(err.Tags.GetString("Type"))

            Case ExplorerDtoError.RecycleBin
                Throw New Client.Shared.ResourceRecycleBinException(err.Tags.GetString("Type"))

            Case Else
                RuleViolationManager.Throw(err)
        End Select
    End Sub

    ''' <summary>
    ''' This is the binding shape for GetExplorer's POST body; its lower-case field names are the
    ''' ones the posted data must use.
    ''' </summary>
    Public Class GetExplorerArgs
        Public entityId As Integer
        Public folderId As String
        Public expanded As New List(Of Integer)
        Public includeTabs As Boolean
    End Class

End Class
