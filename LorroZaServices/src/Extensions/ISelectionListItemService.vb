Imports System
Imports System.ServiceModel
Imports Sydatra.Services
Namespace Extensions
  <ServiceContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
  Public Interface ISelectionListItemService

    ''' <summary>
    ''' DuplicateCustomID is pinned to 0, which is also the default of the type, so an unset Error
    ''' reads as DuplicateCustomID. The other members follow in order up to ValueRequired = 9, and
    ''' inserting one shifts every later value.
    ''' </summary>
    Enum [Error]
      DuplicateCustomID = 0
      InvalidCustomID
      InvalidIcon
      InvalidLabel
      InvalidValue
      ItemInUse
      ItemNotFound
      LabelRequired
      ListNotFound
      ValueRequired
    End Enum

    ''' <summary>
    ''' Adds a new selection list item.
    ''' </summary>
    <OperationContract()>
    Function AddListItem(item As SelectionListItemDTO) As ServiceResponse(Of Integer?)

    ''' <summary>
    ''' Deletes one or more selection list items.
    ''' </summary>
    <OperationContract()> _
    Function DeleteListItems(req As DeleteItemsRequest) As ServiceResponse

    ''' <summary>
    ''' Gets the list items that belong to a selection list.
    ''' </summary>
    <OperationContract()>
    Function GetListItems(listID As Integer) As ServiceResponse(Of SelectionListItemCollection)

    ''' <summary>
    ''' Moves one or more list items before, after, or into the dest item.
    ''' </summary>
    <OperationContract()>
    Function MoveListItems(req As MoveItemsRequest) As ServiceResponse

    ''' <summary>
    ''' Fetches an item for editing.
    ''' </summary>
    <OperationContract()>
    Function LoadListItem(itemID As Integer) As ServiceResponse(Of SelectionListItemDTO)

    ''' <summary>
    ''' Saves an item.
    ''' </summary>
    <OperationContract()>
    Function SaveListItem(item As SelectionListItemDTO) As ServiceResponse

  End Interface
End Namespace
