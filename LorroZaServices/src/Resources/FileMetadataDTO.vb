' Describes a stored file's identity, name, description, MIME type, URL, two flags (IsStatic,
' IsTextFile) and who created and last changed it and when, as a data contract.
Imports System
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports Sydatra.Services

Namespace Resources

  ' Defines the <see cref="FileMetadataDTO" />
  <DataContract([Namespace]:="http://schemas.example/v5.3.0/services")>
  Public NotInheritable Class FileMetadataDTO

#Region " Properties "

    <DataMember> _
    Public Property ID As Guid

    <DataMember> _
    Public Property Name As String

    <DataMember> _
    Public Property Description As String

    <DataMember> _
    Public Property IsStatic As Boolean

    <DataMember> _
    Public Property IsTextFile As Boolean

    <DataMember> _
    Public Property MimeType As String

    <DataMember> _
    Public Property URL As String

    <DataMember> _
    Public Property CreatedBy As String

    ''' <summary>
    ''' The dates are nullable, so an unset value serializes as null instead of Date's default
    ''' value.
    ''' </summary>
    <DataMember> _
    Public Property CreatedDate As Date?

    <DataMember> _
    Public Property ChangedBy As String

    <DataMember> _
    Public Property ChangedDate As Date?

#End Region

  End Class

End Namespace
