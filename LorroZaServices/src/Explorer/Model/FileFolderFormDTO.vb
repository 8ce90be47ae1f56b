' Concrete built-in view form for file folders, adding an upload flag and document type settings
' to BuiltinViewFormDTO's members.
#Region " Imports "

Imports System.ServiceModel
Imports System.Runtime.Serialization

#End Region

Namespace Explorer.Model

  ''' <summary>
  ''' A form for displaying file folders.
  ''' </summary>
  <DataContract([Namespace]:="http://schemas.example/v5.3.0/services")> _
  Public NotInheritable Class FileFolderFormDTO
    Inherits BuiltinViewFormDTO

#Region " Constructor "

    ''' <summary>
    ''' Default constructor.
    ''' </summary>
    Public Sub New()
      MyBase.New()
    End Sub

#End Region

#Region " Properties "

    Private _AllowUploads As Boolean
    <DataMember()> _
    Public Property AllowUploads() As Boolean
      Get
        Return _AllowUploads
      End Get
      Set(value As Boolean)
        _AllowUploads = value
      End Set
    End Property

    ''' <summary>
    ''' DefaultDocTypeID is nullable, so the absence of a default can be sent as Nothing.
    ''' DefaultDocTypeName is a separate member, and nothing here keeps the ID and the name in step.
    ''' </summary>
    Private _DefaultDocTypeID As Integer?
    <DataMember()> _
    Public Property DefaultDocTypeID() As Integer?
      Get
        Return _DefaultDocTypeID
      End Get
      Set(value As Integer?)
        _DefaultDocTypeID = value
      End Set
    End Property

    Private _DefaultDocTypeName As String
    <DataMember()> _
    Public Property DefaultDocTypeName() As String
      Get
        Return _DefaultDocTypeName
      End Get
      Set(value As String)
        _DefaultDocTypeName = value
      End Set
    End Property

    ''' <summary>
    ''' A second name held alongside DefaultDocTypeName; the class stores both and chooses neither,
    ''' so the code that reads the form decides between them.
    ''' </summary>
    Private _FallbackDocTypeName As String
    <DataMember()> _
    Public Property FallbackDocTypeName() As String
      Get
        Return _FallbackDocTypeName
      End Get
      Set(value As String)
        _FallbackDocTypeName = value
      End Set
    End Property

#End Region

  End Class

End Namespace
