Imports System
Imports System.ServiceModel
Imports Sydatra.Services
Namespace Extensions
  <ServiceContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
  Public Interface IExtensionService

    ''' <summary>
    ''' DuplicateCustomID is set to 1, so 0 is not a member. Alphabetical order runs on to
    ''' NameRequired = 9. DuplicateCustomID is 1 here but 4 in IColumnService's Error, so values do
    ''' not carry across services.
    ''' </summary>
    Enum [Error]
      DuplicateCustomID = 1
      DuplicateDatabaseName
      ExtensionHasData
      ExtensionNotFound
      InvalidCustomID
      InvalidDatabaseName
      InvalidDescription
      InvalidName
      NameRequired
    End Enum

    ''' <summary>
    ''' Adds a new data extension.
    ''' </summary>
    <OperationContract()>
    Function AddExtension(ext As ExtensionDTO) As ServiceResponse(Of Integer?)

    ''' <summary>
    ''' Fully removes a data extension.
    ''' </summary>
    <OperationContract()>
    Function DeleteExtension(extID As Integer, confirmed As Boolean) As ServiceResponse

    ''' <summary>
    ''' Fetches a data extension for editing.
    ''' </summary>
    <OperationContract()>
    Function LoadExtension(extID As Integer) As ServiceResponse(Of ExtensionDTO)

    ''' <summary>
    ''' Saves a data extension.
    ''' </summary>
    <OperationContract()>
    Function SaveExtension(ext As ExtensionDTO) As ServiceResponse

    ''' <summary>
    ''' Gets the statistics that describe this extension.
    ''' </summary>
    <OperationContract()>
    Function GetExtensionStatistics(extID As Integer) As ServiceResponse(Of ExtensionStatistics)

    ''' <summary>
    ''' Gets the collection of all data extensions.
    ''' </summary>
    <OperationContract>
    Function ListDataExtensions() As ServiceResponse(Of ExtensionCollection)

  End Interface
End Namespace
