' Offers one identity lookup that maps free query text to IdentityResults.
Imports Sydatra.Services

Namespace Security

   <ServiceModel.ServiceContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
   Public Interface IIdentityService

      <ServiceModel.OperationContract>
      Function Query(text As String) As ServiceResponse(Of IdentityResults)

   End Interface

End Namespace
