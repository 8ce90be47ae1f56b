Imports System.Net
Imports System.Web.Mvc
Imports Sydatra.Client.Web.Serialization
Imports LorroZa.Services.Processes
Imports LorroZa.Web.Shared.Modules.Process

''' <summary>
''' Serves a lazily expanded process tree, with the process as root, then keys, stages and
''' decisions, plus adding and deleting nodes.
''' </summary>
Public Class ProcessController
    Inherits ManageAreaController

    Private _processService As IProcessService = New ProcessServiceClient()

    ''' <summary>
    ''' Per-request cache of the loaded process in HttpContext.Items, which lasts only for the
    ''' current request; GetProcess checks it before calling the service.
    ''' </summary>
    Private Property Process As ProcessUIO
        Get
            Return TryCast(HttpContext.Items("process-controller-process"), ProcessUIO)
        End Get
        Set(value As ProcessUIO)
            HttpContext.Items("process-controller-process") = value
        End Set
    End Property

    <HttpGet()> _
    Function Index(processId As Integer) As ActionResult
        ' The first view expands only the root, so the path holds just the process id, and it
        ' preloads the root plus its keys so that level shows without another request; a missing
        ' process gives a Nothing name.
        Return JsonNetResult.GetResult(New With {
            .processId = processId,
            .processName = GetProcess(processId)?.Name,
            .expandPath = New List(Of Integer) From {processId},
            .preloadNodes = GetPreloadNodes(processId)
        })
    End Function

    <HttpGet()> _
    Function GetNodes(processId As Integer, nodeType As String, nodeId As Integer?) As ActionResult
        Dim nodes As New ProcessNodeCollectionUIO()

        ' The node type names the parent being expanded: "Process" yields its keys, "ProcessKey"
        ' the stages of that key, and "ProcessStage" the decisions of that stage. Any other value
        ' returns the empty collection. The last two cases need nodeId, because .Value on an empty
        ' Integer? throws.
        Select Case nodeType
            Case "Process"
                nodes = GetKeys(processId)
            Case "ProcessKey"
                nodes = GetStages(nodeId.Value)
            Case "ProcessStage"
                nodes = GetDecisions(nodeId.Value)
        End Select

        Return JsonNet(nodes)
    End Function

    <HttpPost()> _
    Function AddNode(node As ProcessTreeNodeUIO) As ActionResult
        Dim dto = AutoMapper.Mapper.Map(Of ProcessTreeNodeDTO)(node)
        Dim res = _processService.AddProcessNode(dto)
        If res.HasError Then RuleViolationManager.Throw(res.Error)

        ' The returned node gets a fresh GUID as its tree id and the object id from the service;
        ' for example, a stage the service stores as 42 comes back with ObjectID 42.
        dto.ID = Guid.NewGuid()
        dto.ObjectID = res.Data.Value

        Return JsonNetResult.GetResult(AutoMapper.Mapper.Map(Of ProcessTreeNodeUIO)(dto))
    End Function

    <HttpDelete()> _
    Function DeleteNode(node As ProcessTreeNodeUIO) As ActionResult
        ' The posted node is mapped to the DTO form the service takes for deletion; success is a
        ' bare 200.
        Dim dto = AutoMapper.Mapper.Map(Of ProcessTreeNodeDTO)(node)
        Dim res = _processService.DeleteProcessNode(dto)
        If res.HasError Then RuleViolationManager.Throw(res.Error)

        Return New HttpStatusCodeResult(HttpStatusCode.OK)
    End Function

    ''' <summary>
    ''' Uses the request's cached process when one is present; otherwise it loads the process and
    ''' maps it to the UI type.
    ''' </summary>
    Private Function GetProcess(id As Integer) As ProcessUIO
        Dim result As ProcessUIO

        If Process IsNot Nothing Then
            result = Process
        Else
            Dim res = _processService.LoadProcess(id)
            If res.HasError Then RuleViolationManager.Throw(res.Error)
            result = AutoMapper.Mapper.Map(Of ProcessUIO)(res.Data)
        End If

        Return result
    End Function

    Private Function GetKeys(processId As Integer) As ProcessNodeCollectionUIO
        Dim res = CType(New ProcessKeyServiceClient(), IProcessKeyService).ListKeys(processId)
        If res.HasError Then RuleViolationManager.Throw(res.Error)

        Return AutoMapper.Mapper.Map(Of ProcessNodeCollectionUIO)(res.Data)
    End Function

    Private Function GetStages(keyId As Integer) As ProcessNodeCollectionUIO
        Dim res = CType(New ProcessStageServiceClient(), IProcessStageService).ListStages(keyId)
        If res.HasError Then RuleViolationManager.Throw(res.Error)

        Return AutoMapper.Mapper.Map(Of ProcessNodeCollectionUIO)(res.Data)
    End Function

    Private Function GetDecisions(stageId As Integer) As ProcessNodeCollectionUIO
        Dim res = CType(New ProcessDecisionServiceClient(), IProcessDecisionService).ListDecisions(stageId)
        If res.HasError Then RuleViolationManager.Throw(res.Error)

        Return AutoMapper.Mapper.Map(Of ProcessNodeCollectionUIO)(res.Data)
    End Function

    ''' <summary>
    ''' Builds a flat preload list with the process node first and then one node per key, each
    ''' keeping its ParentId so the client can nest them.
    ''' </summary>
    Private Function GetPreloadNodes(processId As Integer) As ProcessTreeNodeCollectionUIO
        Dim nodes As New ProcessTreeNodeCollectionUIO()
        Dim processItem = GetProcess(processId)
        Dim root = ConvertToTreeNode(processItem)
        nodes.Add(root)

        For Each key In GetKeys(processId)
            nodes.Add(ConvertToTreeNode(key))
        Next

        Return nodes
    End Function

    ''' <summary>
    ''' Copies the display fields into a tree node; the item must carry an Id, since .Value on a
    ''' missing one throws.
    ''' </summary>
    Private Function ConvertToTreeNode(item As ProcessNodeUIO) As ProcessTreeNodeUIO
        Return New ProcessTreeNodeUIO With {
            .Icon = item.Icon,
            .ObjectId = item.Id.Value,
            .Name = item.Name,
            .ParentId = item.ParentId
        }
    End Function

End Class
