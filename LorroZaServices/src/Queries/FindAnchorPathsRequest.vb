Imports System.Runtime.Serialization
Imports System.ServiceModel
Imports System.Runtime.Serialization.Json

Namespace Queries

  ''' <summary>
  ''' Request for anchor paths. It does not inherit PaletteRequest, so keywords, sort orders and
  ''' paging are declared here. DataContractSerializer creates instances without running
  ''' constructors or property initializers, so a member a client omits arrives as 0, Nothing or
  ''' False, not the default written below. The namespace URI is part of the wire contract, and
  ''' changing it breaks existing clients.
  ''' </summary>
  <DataContract(Namespace:="http://schemas.example/v5.3.0/services")>
  Public NotInheritable Class FindAnchorPathsRequest

    ' <Properties> ===========================================================
#Region "Properties"
#Region "Keywords"
    ''' <summary>
    ''' Gets or sets the Keywords used to narrow the search.
    ''' </summary>
    ''' <value>The Keywords used to narrow the search.</value>
    ''' <returns>The query term(s).</returns>
    <DataMember> _
    Public Property Keywords() As String
      Get
        Return _Keywords
      End Get
      Set(ByVal value As String)
        _Keywords = value
      End Set
    End Property
    ''' <summary>
    ''' The DataMember sits on the property, so the serializer reads and writes through these
    ''' accessors and never uses this field by its own name.
    ''' </summary>
    Private _Keywords As String
#End Region

#Region "Orders"
    ''' <summary>
    ''' Gets or sets the sort orders.
    ''' </summary>
    ''' <value>The sort orders.</value>
    ''' <returns>A List of sort orders.</returns>
    <DataMember()> _
    Public Property Orders() As List(Of Order)
      Get
        Return _Orders
      End Get
      Set(ByVal value As List(Of Order))
        _Orders = value
      End Set
    End Property
    ''' <summary>
    ''' This field has no initializer, so Orders stays Nothing unless a client sends it.
    ''' </summary>
    Private _Orders As List(Of Order)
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

#Region "Column"
    ''' <summary>
    ''' Defines the sort columns.
    ''' </summary>
    Public Enum Column
      ''' <summary>
      ''' Target is the zero value, so an Order whose Column is omitted sorts by Target.
      ''' DataContractJsonSerializer writes enums as numbers, so add new members after Path;
      ''' reordering them changes what JSON clients send.
      ''' </summary>
      [Target]
      [Path]
    End Enum
#End Region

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
