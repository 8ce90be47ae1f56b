Imports System
Imports System.ServiceModel
Imports Sydatra.Services
Namespace Queries
  ''' <summary>
  ''' Provides a set of methods for querying columns.
  ''' </summary>
  <ServiceContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
  Public Interface IQueryService

    ''' <summary>
    ''' The members are alphabetical and unnumbered: AutoValueNotFound 0, ColumnNotFound 2,
    ''' TemplateNotFound 5. An unset Error reads as AutoValueNotFound. ColumnNotFound is 2 here but
    ''' 1 in IColumnService's Error. Keeping alphabetical order means a new member may land mid-list
    ''' and shift the values after it.
    ''' </summary>
    Enum [Error]
      AutoValueNotFound
      AutoValueNotSupported
      ColumnNotFound
      FunctionNotFound
      FunctionNotSupported
      TemplateNotFound
    End Enum

    ''' <summary>
    ''' Clears the cache.
    ''' </summary>
    <OperationContract()>
    Function ClearCache() As ServiceResponse

    ''' <summary>
    ''' Finds the unique anchor paths that exist between an entity type and any other entity type, optionally including any direction.
    ''' </summary>
    <OperationContract()>
    Function FindAnchorPaths(req As FindAnchorPathsRequest) As ServiceResponse(Of FindAnchorPathsDTO)

    ''' <summary>
    ''' Finds the columns that are accessible across one, two or three paths from an entity type.
    ''' </summary>
    <OperationContract()>
    Function FindColumns(req As FindColumnsRequest) As ServiceResponse(Of FindColumnsDTO)

    ''' <summary>
    ''' Finds the columns that are filterable through a one, two or three path from an entity type.
    ''' </summary>
    <OperationContract()>
    Function FindFilterableColumns(req As FindColumnsRequest) As ServiceResponse(Of FindColumnsDTO)

    ''' <summary>
    ''' Gets information about the column referenced by the specified path.
    ''' </summary>
    <OperationContract()>
    Function GetColumnInfo(req As ColumnInfoRequest) As ServiceResponse(Of ColumnInfoDTO)

    ''' <summary>
    ''' Gets filter information about the last column referenced by the specified path.
    ''' </summary>
    <OperationContract()>
    Function GetFilterInfo(req As FilterInfoRequest) As ServiceResponse(Of FilterInfoDTO)

    ''' <summary>
    ''' Gets the maximum number of allowed ancestors for a system-defined ancestor function in an entity path.
    ''' </summary>
    <OperationContract()>
    Function GetMaxAncestorDepth() As ServiceResponse(Of Integer)

    ''' <summary>
    ''' Gets the collection of templates that are used to construct the SQL query.
    ''' </summary>
    <OperationContract()>
    Function GetTemplates() As ServiceResponse(Of TemplatesDTO)

    ''' <summary>
    ''' Gets the identifier of the entity template.
    ''' </summary>
    <OperationContract()>
    Function GetEntityTemplateID() As ServiceResponse(Of Integer)

  End Interface
End Namespace
