Namespace Rules
    ''' <summary>
    ''' A rule script as its editors see it; MappingRegistrar maps it to and from RuleScriptDTO by name.
    ''' </summary>
    Public Class RuleScriptUIO
        Public Property Id As Guid?
        Public Property Category As String
        Public Property Name As String
        Public Property Description As String
        Public Property Content As String
        Public Property IsBuiltIn As Boolean
        Public Property CreatedBy As String
        Public Property CreatedDate As Date?
        Public Property ChangedBy As String
        Public Property ChangedDate As Date?
    End Class
End Namespace
