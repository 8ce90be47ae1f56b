' Offers one search operation that turns a SearchRequest into a SearchResultsDTO.
Imports Sydatra.Services

Namespace Search

   <ServiceModel.ServiceContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
   Public Interface ISearchService

      <ServiceModel.OperationContract>
      Function Search(req As SearchRequest) As ServiceResponse(Of SearchResultsDTO)

   End Interface

End Namespace
