' WCF contract for two working-set lists, quick access and recent items, each with add, delete and
' load operations on WorkingSetItemDTO; quick-access deletes take a collection of routes,
' recent-item deletes take a single route.
Imports System.ServiceModel
Imports Sydatra.Services
Imports Sydatra.Services.Collections
Namespace Personalization
  <ServiceContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
  Public Interface IWorkingSetService

    ''' <summary>
    ''' Values are implicit and count from 0: InvalidName is 0, InvalidRoute is 1, TooManyItems is
    ''' 2.
    ''' </summary>
    Enum [Error]
      InvalidName
      InvalidRoute
      TooManyItems
    End Enum

#Region " QUICK ACCESS SERVICES "

    <OperationContract()>
    Function AddQuickAccess(src As WorkingSetItemDTO) As ServiceResponse

    <OperationContract()>
    Function DeleteQuickAccess(routes As StringCollection) As ServiceResponse

    <OperationContract()>
    Function LoadQuickAccess() As ServiceResponse(Of WorkingSetItemCollection)

#End Region

#Region " RECENT ITEM SERVICES "

    <OperationContract()>
    Function AddRecentItem(src As WorkingSetItemDTO) As ServiceResponse

    <OperationContract()>
    Function DeleteRecentItem(route As String) As ServiceResponse

    <OperationContract()>
    Function LoadRecentItems() As ServiceResponse(Of WorkingSetItemCollection)

#End Region

  End Interface
End Namespace
