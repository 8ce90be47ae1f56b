' Defines the serialized shape of an entity type and a list type for sending several at once.
' Every property carries DataMember, so the data contract serializer writes all of them, and the
' collection writes each item under the element name "Type". EntityTypeServiceClient sends and
' receives these objects through its add, load, save, list and query calls.
Imports System.Runtime.Serialization
Imports LorroZa.Services.Security

Namespace EntityTypes

    ''' <summary>
    ''' Entity Type created by administrators and assigned to entity instances
    ''' </summary>
	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", Name:="EntityType")>
    Public NotInheritable Class EntityTypeDTO

		''' <summary>
		''' Nullable, so a type that has not been stored yet can go out with no ID at all.
		''' </summary>
		<DataMember()>
        Public Property ID As Integer?

		<DataMember()>
        Public Property CustomID As String

		<DataMember()>
        Public Property Icon As String

		<DataMember()>
        Public Property Name As String

		<DataMember()>
        Public Property Description As String

		<DataMember()>
        Public Property IsRoot As Boolean

		<DataMember()>
        Public Property IsShortcut As Boolean

		<DataMember()>
        Public Property IsSecurable As Boolean

		<DataMember()>
        Public Property IsParentSecurityCopied As Boolean

		''' <summary>
		''' Security settings travel in this ACL_DTO together with the PermissionCollection below.
		''' </summary>
		<DataMember()>
        Public Property ACL As ACL_DTO

		<DataMember()>
        Public Property Permissions As PermissionCollection

		''' <summary>
		''' Unlike the nullable IDs, this is a plain Integer, so an unset value is sent as 0.
		''' </summary>
		<DataMember()>
        Public Property CreatorAllowed As Integer

		<DataMember()>
        Public Property CreatorDenied As Integer

		''' <summary>
		''' Both canvas IDs are nullable Guids, so a type may have neither canvas.
		''' </summary>
		<DataMember()>
        Public Property CreateCanvasID As Guid?

		<DataMember()>
        Public Property PropertiesCanvasID As Guid?

		<DataMember()>
        Public Property DefaultDocTypeID As Integer?

		''' <summary>
		''' The default doc type is given both by ID and by name, and the two are separate members.
		''' </summary>
		<DataMember()>
        Public Property DefaultDocTypeName As String

		<DataMember()>
        Public Property FallbackDocTypeName As String

		<DataMember()>
        Public Property RootFolderID As Integer?

		<DataMember()>
        Public Property ViewID As Integer?

    End Class

    ''' <summary>
    ''' List of Entity Types
    ''' </summary>
    <CollectionDataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", ItemName:="Type")>
    Public NotInheritable Class EntityTypeCollection
        Inherits List(Of EntityTypeDTO)
    End Class

End Namespace
