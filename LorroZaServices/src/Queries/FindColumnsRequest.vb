Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Json

Namespace Queries

  ''' <summary>
  ''' Used to retrieve available query columns.
  ''' </summary>
  <DataContract(Namespace:="http://schemas.example/v5.3.0/services")>
  Public NotInheritable Class FindColumnsRequest
    Inherits PaletteRequest

    ' <Properties> ===========================================================
#Region "Properties"
#Region "Depth"
    ''' <summary>
    ''' Gets or sets the maximum parent relationship depth between the Column context.
    ''' </summary>
    ''' <value>The maximum parent relationship depth between the Column context.</value>
    ''' <returns>The maximum parent relationship depth between the Column context</returns>
    ''' <remarks>Typically used for Notifications.</remarks>
    <DataMember()> _
    Public Property Depth() As Integer? = 0
#End Region


#Region "Category"
    ''' <summary>
    ''' Gets or sets the category of columns that are to be returned.
    ''' </summary>
    ''' <value>The category of columns that are to be returned.</value>
    ''' <returns>The category of columns.</returns>
    <DataMember()> _
    Public Property Category() As ColumnCategory = ColumnCategory.Common

    ''' <summary>
    ''' Enumerates the basic category types.
    ''' </summary>
    Public Enum [ColumnCategory]
      ''' <summary>
      ''' All is the zero value. The Common initializer is skipped on deserialization, so a request
      ''' that omits Category asks for All. In the same way, an omitted References or Condense
      ''' arrives as False, and an omitted PageSize arrives as Nothing rather than 0.
      ''' </summary>
      All
      Common
      SingleSelect
      ''' <summary>
      ''' JSON carries these values as numbers, so add new categories after MultiSelect; reordering
      ''' them shifts the values clients send.
      ''' </summary>
      MultiSelect
    End Enum
#End Region

#Region "Keywords"
    ''' <summary>
    ''' Gets or sets the Keywords used to narrow the search.
    ''' </summary>
    ''' <value>The Keywords used to narrow the search.</value>
    ''' <returns>The query term(s).</returns>
    <DataMember()> _
    Public Property Keywords() As String
#End Region

#Region "Includes"
    ''' <summary>
    ''' Gets or sets the Columns that must be included.
    ''' </summary>
    ''' <value>The Columns that must be included.</value>
    ''' <returns>The Columns that must be included.</returns>
    <DataMember()> _
    Public Property Include() As HashSet(Of String)
#End Region

#Region "Excluded"
    ''' <summary>
    ''' Gets or sets the Columns that cannot be returned.
    ''' </summary>
    ''' <value>The Columns that cannot be returned.</value>
    ''' <returns>The Columns that cannot be returned.</returns>
    <DataMember()> _
    Public Property Exclude() As HashSet(Of String)
#End Region

#Region "Names"
    ''' <summary>
    ''' Gets or sets a lookup of unique Column name by column identifier.
    ''' </summary>
    <DataMember()> _
    Public Property Names() As Dictionary(Of String, String)
#End Region

#Region "References"
    ''' <summary>
    ''' Determines weither information regarding the Object in which the Column is used, and it's source are returned.
    ''' </summary>
    <DataMember()> _
    Public Property References() As Boolean = True
#End Region

#Region "Condense"
    ''' <summary>
    ''' Indicates that when a column with multiple sources exists at multiple levels, they should be condensed.
    ''' </summary>
    <DataMember()> _
    Public Property Condense() As Boolean = True
#End Region

#Region "Column"
    ''' <summary>
    ''' Defines the sort columns.
    ''' </summary>
    Public Enum [Column]
      ''' <summary>
      ''' Name is the zero value, so an Order without a Column sorts by Name. These members are sent
      ''' as numbers in JSON, so append new ones instead of reordering.
      ''' </summary>
      [Name]
      [UsedBy]
      [FoundIn]
    End Enum
#End Region

#Region "Orders"
    ''' <summary>
    ''' Gets or sets the sort orders.
    ''' </summary>
    ''' <value>The sort orders.</value>
    ''' <returns>A List of sort orders.</returns>
    <DataMember()> _
    Public Property Orders() As List(Of Order)
#End Region

#Region "Page Index"
    ''' <summary>
    ''' Gets or sets the zero-based index of the page to be returned.
    ''' </summary>
    ''' <value>The zero-based index of the page to be returned.</value>
    ''' <returns>The zero-based index of the page to be returned.</returns>
    <DataMember()> _
    Public Property PageIndex() As Integer = 0
#End Region

#Region "Page Size"
    ''' <summary>
    ''' Gets or sets the number of records to be returned per page.
    ''' </summary>
    ''' <value>The number of records per page.</value>
    ''' <returns>The number of records per page.</returns>
    <DataMember()> _
    Public Property PageSize() As Integer? = 0
#End Region
#End Region
    ' </Properties> ==========================================================

    ' <Order> ================================================================
#Region "Order"
    ''' <summary>
    ''' Order is a structure used in the orders property.
    ''' </summary>
    <DataContract(Namespace:="http://schemas.example/v5.3.0/services", Name:="Order")> _
    Public NotInheritable Class Order
      ''' <summary>
      ''' Initializes a new instance of the Order class.
      ''' </summary>
      Public Sub New()
      End Sub

      ' <Properties> =============================================================
#Region "Properties"
#Region "Column"
      ''' <summary>
      ''' Gets or sets the column to be sorted.
      ''' </summary>
      ''' <value>The column.</value>
      ''' <returns>The column.</returns>
      <DataMember()> _
      Public Property [Column]() As Column
#End Region

#Region "Ascending"
      ''' <summary>
      ''' Gets or sets the value indicating whether the column should be sorted in an ascending manner.
      ''' </summary>
      ''' <value>A value indicating whether the column should be sorted in an ascending manner.</value>
      ''' <returns>A value indicating whether the column should be sorted in an ascending manner.</returns>
      <DataMember()> _
      Public Property Ascending() As Boolean = True
#End Region
#End Region
      ' </Properties> ============================================================

    End Class
#End Region
    ' </Order> ===============================================================
  End Class

End Namespace
