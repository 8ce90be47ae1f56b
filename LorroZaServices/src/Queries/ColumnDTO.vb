Imports System.Runtime.Serialization
Imports System.ServiceModel

Namespace Queries

  ''' <summary>
  ''' Column represent a schema column.
  ''' </summary>
  ''' <remarks>
  ''' This is the type returned for all other types that represent schema columns.
  ''' </remarks>
  <DataContract(Namespace:="http://schemas.example/v5.3.0/services", Name:="Column")>
  Public Class ColumnDTO

    ' <Properties> ===========================================================
#Region "Properties"
#Region "Id"
    ''' <summary>
    ''' Gets the unique identifier of the column.
    ''' </summary>
    ''' <value>The column unique identifier.</value>
    ''' <returns>The column unique identifier.</returns>
    <DataMember()> _
    Public Property Id() As String
#End Region

#Region "Name"
    ''' <summary>
    ''' Gets the name of the column.
    ''' </summary>
    ''' <value>The column name.</value>
    ''' <returns>The column name.</returns>
    <DataMember()> _
    Public Property Name() As String
#End Region

#Region "UsedBy"
    ''' <summary>
    ''' Gets the object in which the column will be used.
    ''' </summary>
    ''' <value>The object in which the column will be used.</value>
    ''' <returns>The object in which the column will be used.</returns>
    <DataMember()> _
    Public Property UsedBy() As String

#End Region

#Region "FoundIn"
    ''' <summary>
    ''' Gets the source root in which the column is found whether that be Entity or Investigations.
    ''' </summary>
    ''' <value>The source root in which the column is found.</value>
    ''' <returns>The source root in which the column is found.</returns>
    <DataMember()> _
    Public Property FoundIn() As String
#End Region

#Region "Sources"
    ''' <summary>
    ''' Gets or sets the sources.
    ''' </summary>
    ''' <value>The sources.</value>
    <DataMember()> _
    Public Property Sources() As SourcesDTO

    ''' <summary>
    ''' Defines a list of sources where the column can be located.
    ''' </summary>
    <CollectionDataContract(ItemName:="Source", Namespace:="http://schemas.example/v5.3.0/services")> _
    Public NotInheritable Class SourcesDTO
      Inherits List(Of String)

      ''' <summary>
      ''' A CollectionDataContract type needs a parameterless constructor. The serializer creates
      ''' the list with it, then adds one entry for each Source element.
      ''' </summary>
      Public Sub New()
        MyBase.New()
      End Sub

      ''' <summary>
      ''' This copies the given items into a new list. Passing Nothing throws ArgumentNullException
      ''' from the List(Of String) constructor.
      ''' </summary>
      Public Sub New(items As IEnumerable(Of String))
        MyBase.New(items)
      End Sub
    End Class
#End Region
#End Region
    ' </Properties> ==========================================================

  End Class
End Namespace
