Imports System
Imports System.ServiceModel
Imports Sydatra.Services
Namespace Extensions
  ''' <summary>
  ''' Changing this namespace changes the contract's XML namespace, and existing clients no longer
  ''' match.
  ''' </summary>
  <ServiceContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
  Public Interface IColumnService

    ''' <summary>
    ''' Members are alphabetical and unnumbered, so ColumnHasData is 0, the default of the type, and
    ''' ViewRequired is 22. Inserting a new name in alphabetical order renumbers everything after
    ''' it. For example, a name placed before ViewNotFound moves it from 21 to 22.
    ''' </summary>
    Enum [Error]
      ColumnHasData
      ColumnNotFound
      ColumnNotUnique
      ColumnTypeNotFound
      DuplicateCustomID
      DuplicateDatabaseName
      ExtensionNotFound
      ''' <summary>
      ''' InvalidCustomID is 7 here but 5 in IExtensionService's Error.
      ''' </summary>
      InvalidCustomID
      InvalidDatabaseName
      InvalidDescription
      InvalidFormat
      InvalidIcon
      InvalidLabel
      InvalidMaxConstraint
      InvalidMinConstraint
      InvalidName
      LabelRequired
      ListNotFound
      ListRequired
      NameRequired
      TooManyColumns
      ViewNotFound
      ViewRequired
    End Enum

    ''' <summary>
    ''' Adds a new column.
    ''' </summary>
    <OperationContract()>
    Function AddColumn(col As ColumnDTO) As ServiceResponse(Of Integer?)

    ''' <summary>
    ''' Deletes one or more columns.
    ''' </summary>
    <OperationContract()>
    Function DeleteColumns(req As DeleteColumnsRequest) As ServiceResponse

    ''' <summary>
    ''' Fetches a column for editing.
    ''' </summary>
    <OperationContract()>
    Function LoadColumn(colID As Integer) As ServiceResponse(Of ColumnDTO)

    ''' <summary>
    ''' Saves a column.
    ''' </summary>
    <OperationContract()>
    Function SaveColumn(col As ColumnDTO) As ServiceResponse

    ''' <summary>
    ''' Gets the identifier for the built-in view that has the specified name. This is for internal use only to avoid hard-coding identifiers
    ''' in the JavaScript client.
    ''' </summary>
    <OperationContract()>
    Function GetBuiltInViewID(typeID As String) As ServiceResponse(Of Integer?)

    ''' <summary>
    ''' Gets an indexed list of column types.
    ''' </summary>
    <OperationContract()>
    Function GetColumnTypes() As ServiceResponse(Of ColumnTypeCollection)

    ''' <summary>
    ''' Gets the collection of form columns that have the specified column.
    ''' </summary>
    <OperationContract()>
    Function GetForms(colID As Integer) As ServiceResponse(Of ColumnReferences)

    ''' <summary>
    ''' Gets the collection of search groups that use this column for filtering.
    ''' </summary>
    <OperationContract()>
    Function GetSearchGroups(colID As Integer) As ServiceResponse(Of ColumnReferences)

    ''' <summary>
    ''' Gets statistics about a column within the context of a specific extension.
    ''' </summary>
    <OperationContract()>
    Function GetStatistics(colID As Integer) As ServiceResponse(Of ColumnStatistics)

  End Interface
End Namespace
