Namespace Tags
''' <summary>
''' A tag as its editors see it; MappingRegistrar maps it to and from TagDTO by name.
''' </summary>
Public Class TagUIO
    Public Property ID As Guid?
    Public Property Name As String
    Public Property Description As String
    Public Property CreatedBy As String
    Public Property CreatedDate As Date?
    Public Property ChangedBy As String
    Public Property ChangedDate As Date?
End Class

''' <summary>
''' A tag expression as its editors see it; MappingRegistrar maps it to and from ExpressionDTO by name.
''' </summary>
Public Class ExpressionUIO
    Public Property ID As Guid?
    Public Property Name As String
    Public Property Description As String
    Public Property Text As String
    Public Property CreatedBy As String
    Public Property CreatedDate As Date?
    Public Property ChangedBy As String
    Public Property ChangedDate As Date?
End Class
End Namespace
