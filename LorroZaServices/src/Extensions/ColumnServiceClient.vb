' Client-side proxy for IColumnService. It inherits the generic ServiceClient and implements the
' same interface, so callers use it in place of the service. Every method forwards its arguments
' unchanged by passing a lambda to the inherited Invoke. That lambda calls the matching operation
' on the service instance it is given. Invoke's result is returned as the method's
' ServiceResponse.
Imports System.ServiceModel
Imports Sydatra.Services


Namespace Extensions

  Public NotInheritable Class ColumnServiceClient
    Inherits ServiceClient(Of IColumnService)
    Implements IColumnService


    Public Function AddColumn(col As ColumnDTO) As ServiceResponse(Of Integer?) Implements IColumnService.AddColumn
      ' The lambda captures col by closure, so the exact same object reaches the service call.
      Return Invoke(Function(service) service.AddColumn(col))

    End Function

    ''' <summary>
    ''' DeleteColumnsRequest carries the IDs to delete and an optional Confirmation value.
    ''' </summary>
    Public Function DeleteColumns(req As DeleteColumnsRequest) As ServiceResponse Implements IColumnService.DeleteColumns
      Return Invoke(Function(service) service.DeleteColumns(req))

    End Function

    Public Function LoadColumn(colID As Integer) As ServiceResponse(Of ColumnDTO) Implements IColumnService.LoadColumn
      Return Invoke(Function(service) service.LoadColumn(colID))

    End Function

    Public Function SaveColumn(col As ColumnDTO) As ServiceResponse Implements IColumnService.SaveColumn
      Return Invoke(Function(service) service.SaveColumn(col))

    End Function

    Public Function GetBuiltInViewID(typeID As String) As ServiceResponse(Of Integer?) Implements IColumnService.GetBuiltInViewID
      Return Invoke(Function(service) service.GetBuiltInViewID(typeID))

    End Function

    Public Function GetColumnTypes() As ServiceResponse(Of ColumnTypeCollection) Implements IColumnService.GetColumnTypes
      ' GetColumnTypes takes no arguments, so the lambda calls it without parentheses.
      Return Invoke(Function(service) service.GetColumnTypes)

    End Function

    ''' <summary>
    ''' GetForms and GetSearchGroups both return ColumnReferences, and each takes a column ID.
    ''' </summary>
    Public Function GetForms(colID As Integer) As ServiceResponse(Of ColumnReferences) Implements IColumnService.GetForms
      Return Invoke(Function(service) service.GetForms(colID))

    End Function

    Public Function GetSearchGroups(colID As Integer) As ServiceResponse(Of ColumnReferences) Implements IColumnService.GetSearchGroups
      Return Invoke(Function(service) service.GetSearchGroups(colID))

    End Function

    Public Function GetStatistics(colID As Integer) As ServiceResponse(Of ColumnStatistics) Implements IColumnService.GetStatistics
      Return Invoke(Function(service) service.GetStatistics(colID))

    End Function

  End Class

End Namespace
