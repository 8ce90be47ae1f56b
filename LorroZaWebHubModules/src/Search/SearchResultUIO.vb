' One search hit, flagged as a file or not, with optional parent and folder ids that may be
' absent.
Namespace Search
    Public Class SearchResultUIO
        Public Property Id As Integer
        Public Property Icon As String
        Public Property Name As String
        Public Property Description As String
        Public Property TypeName As String
        Public Property IsFile As Boolean
        Public Property ParentId As Integer?
        Public Property FolderId As Integer?
    End Class
End Namespace
