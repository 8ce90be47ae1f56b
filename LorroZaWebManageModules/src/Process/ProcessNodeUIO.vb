' Abstract base for the process stage and status node types, holding identity, display and
' parent/child fields; Id and ParentId may be Nothing.
Namespace Process
    Public MustInherit Class ProcessNodeUIO
        Public Property Id As Integer?
        Public Property ParentId As Integer?
        Public Property CustomId As String
        Public Property Icon As String
        Public Property Name As String
        Public Property Description As String
        Public Property HasChildren As Boolean
    End Class
End Namespace
