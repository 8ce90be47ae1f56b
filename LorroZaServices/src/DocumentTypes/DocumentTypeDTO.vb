' Serializable description of a document type. It carries a nullable ID, a nullable canvas Guid,
' several descriptive strings, two flags and the entity types it holds. A collection type for
' lists of these is defined alongside it.
Imports System.Runtime.Serialization

Namespace DocumentTypes

    <DataContract([Namespace]:="http://schemas.example/v5.3.0/services")>
    Public NotInheritable Class DocumentTypeDTO

        <DataMember()>
        Public Property ID As Integer?

        <DataMember()>
        Public Property CanvasID As System.Guid?

        <DataMember()>
        Public Property CustomID As String

        <DataMember()>
        Public Property Category As String

        <DataMember()>
        Public Property Name As String

        <DataMember()>
        Public Property Description As String

        <DataMember()>
        Public Property IsAssignable As Boolean

        <DataMember()>
        Public Property IsDefault As Boolean

        <DataMember()>
        Public Property EntityTypes As EntityTypeCollection

        ''' <summary>
        ''' EntityTypes starts as an empty collection rather than Nothing, so new instances can be
        ''' added to at once.
        ''' </summary>
        Public Sub New()
            Me.EntityTypes = New EntityTypeCollection()
        End Sub

    End Class

    ''' <summary>
    ''' Each entry is serialized under the element name DocType.
    ''' </summary>
    <CollectionDataContract([Namespace]:="http://schemas.example/v5.3.0/services", ItemName:="DocType")>
    Public NotInheritable Class DocumentTypeCollection
        Inherits List(Of DocumentTypeDTO)
    End Class

End Namespace
