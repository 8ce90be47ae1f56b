' Serializable entity type with an Integer ID, an icon string and a name. These are grouped in
' EntityTypeCollection, the list type used by DocumentTypeDTO.EntityTypes.
Imports System.Runtime.Serialization

Namespace DocumentTypes

    <DataContract([Namespace]:="http://schemas.example/v5.3.0/services")>
    Public NotInheritable Class EntityTypeDTO

        <DataMember()>
        Public Property ID As Integer

        <DataMember()>
        Public Property Icon As String

        <DataMember()>
        Public Property Name As String

    End Class

    ''' <summary>
    ''' Each entry is serialized under the element name Type.
    ''' </summary>
    <CollectionDataContract([Namespace]:="http://schemas.example/v5.3.0/services", ItemName:="Type")>
    Public NotInheritable Class EntityTypeCollection
        Inherits List(Of EntityTypeDTO)
    End Class

End Namespace
