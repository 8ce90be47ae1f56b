' Data contracts for a column definition and its open-ended property bag. ColumnDTO holds fixed
' fields such as names, type and flags, and points to a ColumnProperties dictionary for extra
' settings. The dictionary is keyed by the string constants declared on ColumnProperties.
Imports System.Runtime.Serialization

Namespace Extensions

  <DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
  Public NotInheritable Class ColumnDTO

    ''' <summary>
    ''' ID and ExtensionID are nullable, so a column that has not been stored yet can travel with no
    ''' ID.
    ''' </summary>
    <DataMember()> Public Property ID As Integer?
    <DataMember()> Public Property ExtensionID As Integer?
    ''' <summary>
    ''' TypeID holds a string type code, matching the constants in ColumnType.
    ''' </summary>
    <DataMember()> Public Property TypeID As String
    <DataMember()> Public Property Name As String
    <DataMember()> Public Property Description As String
    <DataMember()> Public Property CustomID As String
    <DataMember()> Public Property DatabaseName As String
    <DataMember()> Public Property Tooltip As String
    <DataMember()> Public Property IsReadOnly As Boolean
    <DataMember()> Public Property IsUnique As Boolean
    <DataMember()> Public Property IsUniqueAllowed As Boolean
    ''' <summary>
    ''' Properties is not created by a constructor, so it stays Nothing unless it is set or
    ''' deserialized.
    ''' </summary>
    <DataMember()> Public Property Properties As ColumnProperties

  End Class


  ''' <summary>
  ''' This is a string-to-Object dictionary serialized as a collection of Item entries. Values are
  ''' untyped, so readers must cast each value they look up.
  ''' </summary>
  <CollectionDataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services", ItemName:="Item")>
  Public NotInheritable Class ColumnProperties
    Inherits System.Collections.Generic.Dictionary(Of String, Object)

    ''' <summary>
    ''' These keys are grouped as numeric limits and formatting settings.
    ''' </summary>
    Public Const ABSOLUTE_MAX As String = "absoluteMax"
    Public Const ABSOLUTE_MIN As String = "absoluteMin"
    Public Const DECIMALS As String = "decimals"
    Public Const FORMAT As String = "format"
    Public Const MAX As String = "max"
    Public Const MIN As String = "min"

    ''' <summary>
    ''' These keys are grouped as display and list or view references.
    ''' </summary>
    Public Const ICON As String = "icon"
    Public Const LABEL As String = "label"
    Public Const LIST_ID As String = "listID"
    Public Const LIST_NAME As String = "listName"
    Public Const VIEW_ID As String = "viewID"

  End Class

End Namespace
