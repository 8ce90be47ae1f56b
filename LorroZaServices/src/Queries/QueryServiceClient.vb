' Exposes the query service through a client class that both implements IQueryService and derives
' from ServiceClient(Of IQueryService), so each interface method forwards to the same-named
' service operation by handing a lambda to the inherited Invoke. The class holds no state of its
' own. Each request object is captured by its lambda and passed to the service as is, and whatever
' ServiceResponse Invoke produces goes straight back to the caller.
Imports Sydatra.Services.Interfaces
Imports Sydatra.Services
Imports LorroZa.Services.Canvas
Imports System.ServiceModel

Namespace Queries

    Public NotInheritable Class QueryServiceClient
        Inherits ServiceClient(Of IQueryService)
        Implements IQueryService

        ''' <summary>
        ''' This is the only method here whose response carries no payload, so it returns the
        ''' non-generic ServiceResponse.
        ''' </summary>
        Public Function ClearCache() As ServiceResponse Implements IQueryService.ClearCache
            Return MyBase.Invoke(Function(service As IQueryService) service.ClearCache())
        End Function

        Public Function FindAnchorPaths(req As FindAnchorPathsRequest) As ServiceResponse(Of FindAnchorPathsDTO) Implements IQueryService.FindAnchorPaths
            Return MyBase.Invoke(Function(service As IQueryService) service.FindAnchorPaths(req))
        End Function

        Public Function FindColumns(req As FindColumnsRequest) As ServiceResponse(Of FindColumnsDTO) Implements IQueryService.FindColumns
            Return MyBase.Invoke(Function(service As IQueryService) service.FindColumns(req))
        End Function

        ''' <summary>
        ''' This method takes the same FindColumnsRequest and returns the same FindColumnsDTO as
        ''' FindColumns; only the service operation called differs, so a change to either type
        ''' affects both methods.
        ''' </summary>
        Public Function FindFilterableColumns(req As FindColumnsRequest) As ServiceResponse(Of FindColumnsDTO) Implements IQueryService.FindFilterableColumns
            Return MyBase.Invoke(Function(service As IQueryService) service.FindFilterableColumns(req))
        End Function

        Public Function GetColumnInfo(req As ColumnInfoRequest) As ServiceResponse(Of ColumnInfoDTO) Implements IQueryService.GetColumnInfo
            Return MyBase.Invoke(Function(service As IQueryService) service.GetColumnInfo(req))
        End Function

        Public Function GetFilterInfo(req As FilterInfoRequest) As ServiceResponse(Of FilterInfoDTO) Implements IQueryService.GetFilterInfo
            Return MyBase.Invoke(Function(service As IQueryService) service.GetFilterInfo(req))
        End Function

        Public Function GetMaxAncestorDepth() As ServiceResponse(Of Integer) Implements IQueryService.GetMaxAncestorDepth
            Return MyBase.Invoke(Function(service As IQueryService) service.GetMaxAncestorDepth())
        End Function

        Public Function GetTemplates() As ServiceResponse(Of TemplatesDTO) Implements IQueryService.GetTemplates
            Return MyBase.Invoke(Function(service As IQueryService) service.GetTemplates())
        End Function

        Public Function GetEntityTemplateID() As ServiceResponse(Of Integer) Implements IQueryService.GetEntityTemplateID
            ' Visual Basic lets a parameterless call drop its parentheses, so this calls
            ' GetEntityTemplateID the same way the calls above do.
            Return MyBase.Invoke(Function(service As IQueryService) service.GetEntityTemplateID)
        End Function

    End Class

End Namespace
