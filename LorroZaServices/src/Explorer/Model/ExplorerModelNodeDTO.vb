' Describes one node of a tree that the serializer carries in a single message. Each node holds
' its own children in Nodes, an ExplorerModelNodeCollection whose items are written as Node
' elements. ParentID points upward by number while Nodes points downward by reference, and nothing
' in the class keeps the two in agreement. Every property is a plain DataMember over a private
' field, so setting one leaves the others unchanged.
#Region " Imports "

Imports System.ServiceModel
Imports System.Runtime.Serialization

#End Region

Namespace Explorer.Model

  ''' <summary>
  ''' Data transfer object for representing a node in the extended properties of a folder or team member.
  ''' </summary>
  <DataContract([Namespace]:="http://schemas.example/v5.3.0/services")> _
  Public NotInheritable Class ExplorerModelNodeDTO

#Region " Properties "

    Private _ID As Integer
    <DataMember()> _
    Public Property ID() As Integer
      Get
        Return _ID
      End Get
      Set(value As Integer)
        _ID = value
      End Set
    End Property

    ''' <summary>
    ''' Nullable, so a node can state that it has no parent (Nothing) separately from having a
    ''' parent whose ID is 0.
    ''' </summary>
    Private _ParentID As Integer?
    <DataMember()> _
    Public Property ParentID() As Integer?
      Get
        Return _ParentID
      End Get
      Set(value As Integer?)
        _ParentID = value
      End Set
    End Property

    Private _EntityTypeID As Integer
    <DataMember()> _
    Public Property EntityTypeID() As Integer
      Get
        Return _EntityTypeID
      End Get
      Set(value As Integer)
        _EntityTypeID = value
      End Set
    End Property

    Private _EntityTypeName As String
    <DataMember()> _
    Public Property EntityTypeName() As String
      Get
        Return _EntityTypeName
      End Get
      Set(value As String)
        _EntityTypeName = value
      End Set
    End Property

    Private _FormTypeID As String
    <DataMember()> _
    Public Property FormTypeID() As String
      Get
        Return _FormTypeID
      End Get
      Set(value As String)
        _FormTypeID = value
      End Set
    End Property

    Private _Icon As String
    <DataMember()> _
    Public Property Icon() As String
      Get
        Return _Icon
      End Get
      Set(value As String)
        _Icon = value
      End Set
    End Property

    Private _Name As String
    <DataMember()> _
    Public Property Name() As String
      Get
        Return _Name
      End Get
      Set(value As String)
        _Name = value
      End Set
    End Property

    Private _IsActive As Boolean
    <DataMember()> _
    Public Property IsActive() As Boolean
      Get
        Return _IsActive
      End Get
      Set(value As Boolean)
        _IsActive = value
      End Set
    End Property

    Private _IsHidden As Boolean
    <DataMember()> _
    Public Property IsHidden() As Boolean
      Get
        Return _IsHidden
      End Get
      Set(value As Boolean)
        _IsHidden = value
      End Set
    End Property

    Private _IsTab As Boolean
    <DataMember()> _
    Public Property IsTab() As Boolean
      Get
        Return _IsTab
      End Get
      Set(value As Boolean)
        _IsTab = value
      End Set
    End Property

    ''' <summary>
    ''' Type is a free String, distinct from the Integer EntityTypeID and from FormTypeID; the class
    ''' does not check it against either.
    ''' </summary>
    Private _Type As String
    <DataMember()> _
    Public Property Type() As String
      Get
        Return _Type
      End Get
      Set(value As String)
        _Type = value
      End Set
    End Property

    ''' <summary>
    ''' Instances made with New start with an empty collection, so children can be added at once.
    ''' The data contract serializer does not run field initializers, so after deserialization Nodes
    ''' holds what the message carried, or Nothing if the element was absent.
    ''' </summary>
    Private _Nodes As New ExplorerModelNodeCollection
    <DataMember()> _
    Public Property Nodes() As ExplorerModelNodeCollection
      Get
        Return _Nodes
      End Get
      Set(value As ExplorerModelNodeCollection)
        _Nodes = value
      End Set
    End Property

#End Region

  End Class

End Namespace
