' Describes a folder for the wire under contract name Folder, which matches the ItemName that
' FolderCollection gives its elements. It carries parent link, path, a HasSubFolders flag and
' audit fields.
Imports System
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports Sydatra.Services

Namespace Resources

  ' Defines the <see cref="FolderDTO" />
  <DataContract([Name]:="Folder", [Namespace]:="http://schemas.example/v5.3.0/services")>
  Public NotInheritable Class FolderDTO

#Region " Properties "

    ''' <summary>
    ''' ID is nullable, unlike FileMetadataDTO.ID, so a Folder can be sent without an ID.
    ''' </summary>
    <DataMember> _
    Public Property ID As Guid?

    <DataMember> _
    Public Property ParentID As Guid?

    <DataMember> _
    Public Property Name As String

    <DataMember> _
    Public Property Description As String

    <DataMember> _
    Public Property Path As String

    <DataMember> _
    Public Property HasSubFolders As Boolean

    <DataMember> _
    Public Property CreatedBy As String

    <DataMember> _
    Public Property CreatedDate As Date?

    <DataMember> _
    Public Property ChangedBy As String

    <DataMember> _
    Public Property ChangedDate As Date?

#End Region

  End Class

End Namespace
