' Plain metadata record for a stored file: a Guid identity, name, description, static and text
' flags, MIME type, URL, and audit fields whose dates may be Nothing.
Namespace Resources
    Public Class FileMetadataUIO
        Public Property ID As Guid
        Public Property Name As String
        Public Property Description As String
        Public Property IsStatic As Boolean
        Public Property IsTextFile As Boolean
        Public Property MimeType As String
        Public Property URL As String
        Public Property CreatedBy As String
        Public Property CreatedDate As Date?
        Public Property ChangedBy As String
        Public Property ChangedDate As Date?
    End Class
End Namespace
