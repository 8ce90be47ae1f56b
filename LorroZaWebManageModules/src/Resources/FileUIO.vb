' Plain property bag for one file's record: identifiers, name, address, type and audit fields,
' with no behaviour of its own.
Imports System.Web.Mvc
Imports LorroZa.Web.UI.Canvas
Imports LorroZa.Web.UI.Tools

Namespace Resources
    Public Class FileUIO
        ''' <summary>
        ''' Id, ParentId and both dates are nullable, so each may hold Nothing.
        ''' </summary>
        Public Property Id As Guid?
        Public Property ParentId As Guid?
        Public Property Name As String
        Public Property Url As String

        Public Property TypeName As String
        Public Property MimeType As String
        Public Property CreatedBy As String
        Public Property CreatedDate As Date?
        Public Property ChangedBy As String
        Public Property ChangedDate As Date?
    End Class

End Namespace
