Imports System.Runtime.Serialization

Namespace Storage

    ''' <summary>
    ''' Represents a request to pack a folder recursively into a compressed container.
    ''' </summary>
    
    <DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services")>
    Public NotInheritable Class PackFolderRequest

        ''' <summary>
        ''' Gets or sets the ID of the folder to pack.
        ''' </summary>

        <DataMember()>
        Public Property FolderID() As Integer

        ''' <summary>
        ''' Gets or sets the ID of the parent folder under which the new
        ''' container folder will be created.
        ''' </summary>

        <DataMember()>
        Public Property ParentID() As Integer

    End Class

End Namespace
