Imports System.Runtime.Serialization

Namespace Queries

  ''' <summary>
  ''' Information about an FindColumns results.
  ''' </summary>
  <DataContract(Namespace:="http://schemas.example/v5.3.0/services")> _
  Public NotInheritable Class FindColumnsDTO

    ' <Properties> ===========================================================
#Region "Properties"
#Region "Columns"
    ''' <summary>
    ''' Gets or sets the current page of columns.
    ''' </summary>
    ''' <value>The current page of columns.</value>
    <DataMember()> _
    Public Property Columns() As New List(Of ColumnDTO)
#End Region

#Region "Total Count"
    ''' <summary>
    ''' Gets or sets the total number of columns, before paging is applied.
    ''' </summary>
    ''' <value>The total number of columns, before paging is applied.</value>
    ''' <returns>The total number of columns, before paging is applied.</returns>
    ''' <remarks>
    ''' If paging is not applied, this value will be identical to the number of columns returned.
    ''' </remarks>
    <DataMember()> _
    Public Property TotalCount() As Integer
#End Region
#End Region
    ' </Properties> ==========================================================

  End Class

End Namespace
