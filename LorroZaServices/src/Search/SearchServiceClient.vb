' Client and data contracts for a paged keyword search. SearchServiceClient passes a SearchRequest
' through Invoke to the service and returns a SearchResultsDTO wrapped in a ServiceResponse. The
' results object has fields named like the request's Keyword, FilterID and PageIndex, together
' with the available Filters, one page of Results and the page and result totals. A caller can
' show one page and then ask for another by sending a request with a different PageIndex.
Imports Sydatra.Services
Imports System.Runtime.Serialization

Namespace Search

  Public NotInheritable Class SearchServiceClient
    Inherits ServiceClient(Of ISearchService)
    Implements ISearchService

    Public Function Search(req As SearchRequest) As ServiceResponse(Of SearchResultsDTO) Implements ISearchService.Search
      Return Invoke(Function(service) service.Search(req))
    End Function

  End Class

  <DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services")>
  Public NotInheritable Class SearchResultsDTO

    <DataMember()>
    Public Property [Keyword]() As String

    ''' <summary>
    ''' FilterID has the same nullable Integer type as SearchFilterDTO.ID, so an entry chosen from
    ''' Filters can be sent back by its ID in the next SearchRequest.
    ''' </summary>
    <DataMember()>
    Public Property [FilterID]() As Integer?

    <DataMember()>
    Public Property [Filters]() As SearchFilterCollection

    <DataMember()>
    Public Property [Results]() As SearchResultCollection

    <DataMember()>
    Public Property [PageIndex]() As Integer

    <DataMember()>
    Public Property [TotalPages]() As Integer

    <DataMember()>
    Public Property [TotalResults]() As Integer

  End Class

  <DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services")>
  Public NotInheritable Class SearchFilterDTO

    <DataMember()>
    Public Property [ID]() As Integer?

    <DataMember()>
    Public Property [Icon]() As String

    <DataMember()>
    Public Property [Name]() As String

  End Class

  ''' <summary>
  ''' ItemName makes each element serialize under a Filter element name. The parameterless
  ''' constructor gives an empty list, and the other copies the given items into a new list, so
  ''' later changes to the source sequence do not affect it.
  ''' </summary>
  <CollectionDataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services", ItemName:="Filter")>
  Public NotInheritable Class SearchFilterCollection
    Inherits List(Of SearchFilterDTO)

    Public Sub New()
    End Sub

    Public Sub New(items As IEnumerable(Of SearchFilterDTO))
      MyBase.New(items)
    End Sub

  End Class

  ''' <summary>
  ''' ID is a plain Integer and is always present on a result, while ParentID and FolderID are
  ''' nullable and may be absent.
  ''' </summary>
  <DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services")>
  Public NotInheritable Class SearchResultDTO

    <DataMember()>
    Public Property [ID]() As Integer

    <DataMember()>
    Public Property [Icon]() As String

    <DataMember()>
    Public Property [Name]() As String

    <DataMember()>
    Public Property [Description]() As String

    <DataMember()>
    Public Property [CreatedBy]() As String

    <DataMember()>
    Public Property [CreatedDate]() As Date

    <DataMember()>
    Public Property [TypeName]() As String

    <DataMember()>
    Public Property [IsFile]() As Boolean

    <DataMember()>
    Public Property [ParentID]() As Integer?

    <DataMember()>
    Public Property [FolderID]() As Integer?

  End Class

  ''' <summary>
  ''' Same shape as SearchFilterCollection, with elements serialized under the Result element name.
  ''' </summary>
  <CollectionDataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services", ItemName:="Result")>
  Public NotInheritable Class SearchResultCollection
    Inherits List(Of SearchResultDTO)

    Public Sub New()
    End Sub

    Public Sub New(items As IEnumerable(Of SearchResultDTO))
      MyBase.New(items)
    End Sub

  End Class

  ''' <summary>
  ''' PageIndex is a required Integer, while PageSize is nullable, so a request left at Nothing
  ''' states no page size at all.
  ''' </summary>
  <DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services")>
  Public NotInheritable Class SearchRequest

    <DataMember()>
    Public Property [Keyword]() As String

    <DataMember()>
    Public Property [FilterID]() As Integer?

    <DataMember()>
    Public Property [PageIndex]() As Integer

    <DataMember()>
    Public Property [PageSize]() As Integer?

  End Class

End Namespace
