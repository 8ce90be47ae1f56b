Imports System.Runtime.Serialization

Namespace Queries

  ''' <summary>
  ''' Defines the information that will control the presentation and interaction within the Filter.
  ''' </summary>
  <DataContract(Name:="FilterInfo", Namespace:="http://schemas.example/v5.3.0/services")> _
  Public NotInheritable Class FilterInfoDTO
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

#Region "IsList"
    ''' <summary>
    ''' Gets or sets the list type.
    ''' </summary>
    <DataMember()> _
    Public Property IsList() As Boolean = False
#End Region

#Region "ListItems"
    ''' <summary>
    ''' Defines a value and name pair used to populate a list.
    ''' </summary>
    <DataContract(Name:="Item", Namespace:="http://schemas.example/v5.3.0/services")> _
    Public NotInheritable Class ListItem

      ''' <summary>
      ''' Gets or sets the name to be displayed.
      ''' </summary>
      ''' <value>The name to be displayed.</value>
      <DataMember()> _
      Public Property Name() As String

      ''' <summary>
      ''' Gets or sets the underlying value used to filter the associate column.
      ''' </summary>
      ''' <value>The underlying value used to filter the associate column.</value>
      <DataMember()> _
      Public Property Value() As String
    End Class

    ''' <summary>
    ''' Gets or sets the list items.
    ''' </summary>
    ''' <value>The list items.</value>
    <DataMember()> _
    Public Property ListItems() As New List(Of ListItem)
#End Region

#Region "Operators"
    ''' <summary>
    ''' Gets or sets the available operators.
    ''' </summary>
    ''' <value>The available operators.</value>
    <DataMember()> _
    Public Property Operators() As New List(Of OperatorDTO)
#End Region

#Region "ScalarFunctions"
    ''' <summary>
    ''' Gets or sets the scalar functions.
    ''' </summary>
    ''' <value>The scalar functions.</value>
    <DataMember()> _
    Public Property ScalarFunctions() As New List(Of FunctionDTO)
#End Region

#Region "AutoValues"
    ''' <summary>
    ''' Gets or sets the auto values.
    ''' </summary>
    ''' <value>The auto values.</value>
    <DataMember()> _
    Public Property AutoValues() As New List(Of AutoValueDTO)
#End Region
#End Region
    ' </Properties> ==========================================================

  End Class

End Namespace
