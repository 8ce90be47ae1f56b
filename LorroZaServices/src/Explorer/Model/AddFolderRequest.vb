' Carries the values a caller supplies to add a folder, as a data contract that the
' DataContractSerializer reads and writes. Each public property is a DataMember over a private
' backing field, with no validation or defaults beyond the .NET ones. An omitted element therefore
' leaves 0, False or Nothing. Members are written in alphabetical order because no DataMember sets
' Order.
#Region " Imports "

Imports System.ServiceModel
Imports System.Runtime.Serialization

#End Region

Namespace Explorer.Model

  ''' <summary>
  ''' A request for adding a new folder.
  ''' </summary>
  <DataContract([Namespace]:="http://schemas.example/v5.3.0/services")> _
  Public NotInheritable Class AddFolderRequest

#Region " Properties "

    ''' <summary>
    ''' ParentID is a plain Integer, so a request that omits it arrives as 0 rather than as a
    ''' missing value; compare ExtensionID below, which can be Nothing.
    ''' </summary>
    Private _ParentID As Integer
    <DataMember()> _
    Public Property ParentID() As Integer
      Get
        Return _ParentID
      End Get
      Set(value As Integer)
        _ParentID = value
      End Set
    End Property

    Private _CustomID As String
    <DataMember()> _
    Public Property CustomID() As String
      Get
        Return _CustomID
      End Get
      Set(value As String)
        _CustomID = value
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

    Private _Description As String
    <DataMember()> _
    Public Property Description() As String
      Get
        Return _Description
      End Get
      Set(value As String)
        _Description = value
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

    ''' <summary>
    ''' Nullable, so Nothing and 0 stay distinct on the wire; a caller that sets no extension sends
    ''' Nothing, which the serializer writes as a nil element by default.
    ''' </summary>
    Private _ExtensionID As Integer?
    <DataMember()> _
    Public Property ExtensionID() As Integer?
      Get
        Return _ExtensionID
      End Get
      Set(value As Integer?)
        _ExtensionID = value
      End Set
    End Property

#End Region

  End Class

End Namespace
