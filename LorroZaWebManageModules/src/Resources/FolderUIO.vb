Namespace Resources
    ''' <summary>
    ''' A resource folder as its editors see it; MappingRegistrar maps it to and from FolderDTO by name.
    ''' </summary>
    Public Class FolderUIO
        Public Property ID As Guid?
        Public Property ParentID As Guid?
        Public Property Name As String
        Public Property Description As String
        Public Property Path As String
        Public Property HasSubFolders As Boolean
        Public Property CreatedBy As String
        Public Property CreatedDate As Date?
        Public Property ChangedBy As String
        Public Property ChangedDate As Date?
    End Class
End Namespace
