' Pairs a folder's ID and name with an entity type's ID and name; FolderReferenceCollection writes
' lists of these as Folder elements.
#Region " Imports "

Imports System.ServiceModel
Imports System.Runtime.Serialization

#End Region

Namespace Explorer.Model

  ''' <summary>
  ''' Data transfer object for a folder reference
  ''' </summary>
  <DataContract([Namespace]:="http://schemas.example/v5.3.0/services")> _
  Public NotInheritable Class FolderReferenceDTO

#Region " Properties "

    ''' <summary>
    ''' IDs and names are separate members with no link enforced between them, so a sender must fill
    ''' both; an omitted ID arrives as 0 and an omitted name as Nothing.
    ''' </summary>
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

    ''' <summary>
    ''' FolderID is not nullable, so a value of 0 cannot be told apart from a missing one.
    ''' </summary>
    Private _FolderID As Integer
    <DataMember()> _
    Public Property FolderID() As Integer
      Get
        Return _FolderID
      End Get
      Set(value As Integer)
        _FolderID = value
      End Set
    End Property

    Private _FolderName As String
    <DataMember()> _
    Public Property FolderName() As String
      Get
        Return _FolderName
      End Get
      Set(value As String)
        _FolderName = value
      End Set
    End Property

#End Region

  End Class

End Namespace
