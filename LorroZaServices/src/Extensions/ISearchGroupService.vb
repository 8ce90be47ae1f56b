Imports System
Imports System.ServiceModel
Imports Sydatra.Services
Namespace Extensions
  <ServiceContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
  Public Interface ISearchGroupService

    ''' <summary>
    ''' GroupNotFound is set to 1, leaving 0 unnamed, so an uninitialized Error matches no member.
    ''' EntityTypeRequired is 2 and InvalidGroupName is 3. Members appended after InvalidGroupName
    ''' keep these values.
    ''' </summary>
    Enum [Error]
      GroupNotFound = 1
      EntityTypeRequired
      InvalidGroupName
    End Enum

    ''' <summary>
    ''' Adds a new search group.
    ''' </summary>
    <OperationContract()>
    Function AddGroup(grp As SearchGroupDTO) As ServiceResponse(Of Guid?)

    ''' <summary>
    ''' Adds one or more items to a search group.
    ''' </summary>
    ''' <remarks>
    ''' Items that are already in the group are not added.
    ''' </remarks>
    <OperationContract()>
    Function AddGroupItems(req As AddGroupItemsRequest) As ServiceResponse(Of AddGroupItemsResult)

    ''' <summary>
    ''' Deletes a search group.
    ''' </summary>
    <OperationContract()>
    Function DeleteGroup(grpID As Guid) As ServiceResponse

    ''' <summary>
    ''' Removes one or more items from a search group.
    ''' </summary>
    <OperationContract()>
    Function DeleteGroupItems(req As DeleteGroupItemsRequest) As ServiceResponse

    ''' <summary>
    ''' Fetches a search group for editing.
    ''' </summary>
    <OperationContract()>
    Function LoadGroup(grpID As Guid) As ServiceResponse(Of SearchGroupDTO)

    ''' <summary>
    ''' Saves a search group.
    ''' </summary>
    <OperationContract()>
    Function SaveGroup(grp As SearchGroupDTO) As ServiceResponse

  End Interface
End Namespace
