' Data contract for a file resource; it adds content bytes, a description, MIME and type display
' data, a folder path, a URL and a dynamic flag to the shared resource fields.
Imports System.Runtime.Serialization
Imports Sydatra.Services

Namespace Resources
    ''' <summary>
    ''' The contract name File is set here, so it stays the same even if the class name FileDTO
    ''' changes.
    ''' </summary>
    <DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services", Name:="File")>
    Public NotInheritable Class FileDTO
        Inherits ResourceDTO

        <DataMember>
        <NotLogged>
        Public Property Content As Byte()

        <DataMember>
        Public Property [Description] As String

        <DataMember>
        Public Property [MimeType] As String

        <DataMember>
        Public Property [TypeIcon] As String

        <DataMember>
        Public Property [TypeName] As String

        <DataMember>
        Public Property [FolderPath] As String

        <DataMember>
        Public Property [URL] As String

        <DataMember>
        Public Property [IsDynamic] As Boolean
    End Class
End Namespace
