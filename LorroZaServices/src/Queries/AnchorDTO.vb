' Data contracts describing what a query can anchor to. An Anchor holds entity types arranged in
' named groups, and document types that each have a category. A separate result shape lists anchor
' paths, each with its own entity types, along with a total count. Every list property starts as
' an empty list when the object is constructed.
Imports System.Runtime.Serialization

Namespace Queries
    ''' <summary>
    ''' Defines the different areas the user can anchor to.
    ''' </summary>
    <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services",
        Name:="Anchor")>
    Public NotInheritable Class AnchorDTO
        ''' <summary>
        ''' Determines the entity types available.
        ''' </summary>
        <DataMember()>
        Public Property EntityTypes As EntityTypesDTO = New EntityTypesDTO()

        ''' <summary>
        ''' Document types.
        ''' </summary>
        <DataMember()>
        Public Property DocumentTypes As DocumentTypesDTO = New DocumentTypesDTO()
    End Class

    ''' <summary>
    ''' Serialized under the contract name Groups, although the class is named EntityTypesDTO.
    ''' </summary>
    <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", Name:="Groups")>
    Public NotInheritable Class EntityTypesDTO

        ''' <summary>
        ''' DataContractSerializer creates objects without running initializers, so a payload
        ''' lacking this member leaves it Nothing.
        ''' </summary>
        <DataMember()>
        Public Property Groups As List(Of EntityTypeGroupDTO) = New List(Of EntityTypeGroupDTO)

    End Class

    <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", Name:="Group")>
    Public NotInheritable Class EntityTypeGroupDTO

        <DataMember()>
        Public Property Name As String

        <DataMember()>
        Public Property Types As List(Of EntityTypeDTO) = New List(Of EntityTypeDTO)

    End Class

    ''' <summary>
    ''' Used by both EntityTypeGroupDTO and AnchorPathDTO as the element type of their Types lists.
    ''' </summary>
    <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", Name:="Type")>
    Public NotInheritable Class EntityTypeDTO

        <DataMember()>
        Public Property Id As Integer

        <DataMember()>
        Public Property Name As String

    End Class

    ''' <summary>
    ''' Unlike a group, a path carries an Id and a Path string alongside its name and entity types.
    ''' </summary>
    <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", Name:="Path")>
    Public NotInheritable Class AnchorPathDTO

        <DataMember()>
        Public Property Id As Integer

        <DataMember()>
        Public Property Name As String

        <DataMember()>
        Public Property Path As String


        <DataMember()>
        Public Property Types As List(Of EntityTypeDTO) = New List(Of EntityTypeDTO)

    End Class

    <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", Name:="DocumentTypes")>
    Public NotInheritable Class DocumentTypesDTO

        <DataMember()>
        Public Property Types As List(Of DocumentTypeDTO) = New List(Of DocumentTypeDTO)

    End Class

    <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", Name:="DocumentType")>
    Public NotInheritable Class DocumentTypeDTO

        <DataMember()>
        Public Property Id As Integer

        <DataMember()>
        Public Property Name As String

        <DataMember()>
        Public Property Category As String

    End Class

    ''' <summary>
    ''' No explicit Name is given, so the contract name defaults to the class name
    ''' FindAnchorPathsDTO.
    ''' </summary>
    <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
    Public NotInheritable Class FindAnchorPathsDTO

        <DataMember()>
        Public Property Paths As List(Of AnchorPathDTO) = New List(Of AnchorPathDTO)

        ''' <summary>
        ''' Set independently of Paths, so it need not equal the number of entries in that list.
        ''' </summary>
        <DataMember()>
        Public Property TotalCount As Integer


    End Class

End Namespace
