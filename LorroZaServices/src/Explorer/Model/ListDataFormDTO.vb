' Concrete view form that adds a canvas Guid, an optional extension reference and three permission
' flags to ViewFormDTO's members.
#Region " Imports "

Imports System.ServiceModel
Imports System.Runtime.Serialization

#End Region

Namespace Explorer.Model

  ''' <summary>
  ''' A form for displaying a listview of a specific data dataType.
  ''' </summary>
  <DataContract([Namespace]:="http://schemas.example/v5.3.0/services")> _
  Public NotInheritable Class ListDataFormDTO
    Inherits ViewFormDTO

#Region " Constructor "

    ''' <summary>
    ''' Default constructor.
    ''' </summary>
    Public Sub New()
      MyBase.New()
    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' Not nullable, unlike ExtensionID, so an unset canvas is Guid.Empty rather than Nothing.
    ''' </summary>
    Private _CanvasID As Guid
    <DataMember()> _
    Public Property CanvasID() As Guid
      Get
        Return _CanvasID
      End Get
      Set(value As Guid)
        _CanvasID = value
      End Set
    End Property

    ''' <summary>
    ''' ExtensionID may be Nothing while ExtensionName holds text, or the reverse; the class keeps
    ''' them as separate members with no check between them.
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

    Private _ExtensionName As String
    <DataMember()> _
    Public Property ExtensionName() As String
      Get
        Return _ExtensionName
      End Get
      Set(value As String)
        _ExtensionName = value
      End Set
    End Property

    ''' <summary>
    ''' The create, edit and delete flags are independent Booleans; a message that omits them reads
    ''' as False for all three.
    ''' </summary>
    Private _AllowCreate As Boolean
    <DataMember()> _
    Public Property AllowCreate() As Boolean
      Get
        Return _AllowCreate
      End Get
      Set(value As Boolean)
        _AllowCreate = value
      End Set
    End Property

    Private _AllowEdit As Boolean
    <DataMember()> _
    Public Property AllowEdit() As Boolean
      Get
        Return _AllowEdit
      End Get
      Set(value As Boolean)
        _AllowEdit = value
      End Set
    End Property

    Private _AllowDelete As Boolean
    <DataMember()> _
    Public Property AllowDelete() As Boolean
      Get
        Return _AllowDelete
      End Get
      Set(value As Boolean)
        _AllowDelete = value
      End Set
    End Property

#End Region

  End Class

End Namespace
