Imports System.Runtime.Serialization
Imports System.ServiceModel

Namespace Queries

  ''' <summary>
  ''' Information about an Entity Index column.
  ''' </summary>
  ''' <remarks>
  ''' This class houses the few additional details that change how the option is treated in the UI.
  ''' </remarks>
  <DataContract(Namespace:="http://schemas.example/v5.3.0/services")> _
  Public NotInheritable Class ColumnInfoDTO
    Inherits ColumnDTO

    ' <Properties> ===========================================================
#Region "Properties"
#Region "DataType"
    ''' <summary>
    ''' Gets or sets the column data type.
    ''' </summary>
    ''' <value>The column data type.</value>
    ''' <returns>The column data type.</returns>
    <DataMember()> _
    Public Property DataType() As String
#End Region

#Region "Scalar Functions"
    ''' <summary>
    ''' Gets or sets the scalar functions.
    ''' </summary>
    ''' <value>The scalar functions.</value>
    <DataMember()> _
    Public Property ScalarFunctions() As List(Of FunctionDTO)
#End Region

#Region "Aggregate Functions"
    ''' <summary>
    ''' Gets or sets the aggregate functions.
    ''' </summary>
    ''' <value>The aggregate functions.</value>
    <DataMember()> _
    Public Property AggregateFunctions() As List(Of FunctionDTO)
#End Region
#End Region
    ' </Properties> ==========================================================

  End Class
End Namespace
