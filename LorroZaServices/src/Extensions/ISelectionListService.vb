Imports System
Imports System.ServiceModel
Imports Sydatra.Services
Namespace Extensions
  <ServiceContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
  Public Interface ISelectionListService

    ''' <summary>
    ''' This enum is pinned at 0 like the item service's Error and shares its first two members:
    ''' DuplicateCustomID 0 and InvalidCustomID 1. After that the two differ; InvalidName is 2 here,
    ''' but the item service has InvalidIcon at 2.
    ''' </summary>
    Enum [Error]
      DuplicateCustomID = 0
      InvalidCustomID
      InvalidName
      InvalidDescription
      ListInUse
      ListNotAlterable
      ListNotFound
      NameRequired
    End Enum

    ''' <summary>
    ''' Adds a new selection list.
    ''' </summary>
    <OperationContract()>
    Function AddList(list As SelectionListDTO) As ServiceResponse(Of Integer?)

    ''' <summary>
    ''' Deletes a selection list.
    ''' </summary>
    <OperationContract()>
    Function DeleteList(listID As Integer) As ServiceResponse

    ''' <summary>
    ''' Fetches a selection list for editing.
    ''' </summary>
    <OperationContract()>
    Function LoadList(listID As Integer) As ServiceResponse(Of SelectionListDTO)

    ''' <summary>
    ''' Saves a selection list.
    ''' </summary>
    <OperationContract()>
    Function SaveList(list As SelectionListDTO) As ServiceResponse

    ''' <summary>
    ''' Gets the collection of selection lists.
    ''' </summary>
    <OperationContract()>
    Function GetLists() As ServiceResponse(Of SelectionListCollection)

    ''' <summary>
    ''' Gets the object references to a selection list.
    ''' </summary>
    <OperationContract()>
    Function GetListReferences(listID As Integer) As ServiceResponse(Of ListReferences)

  End Interface
End Namespace
