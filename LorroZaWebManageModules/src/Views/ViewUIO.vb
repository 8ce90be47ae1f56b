' Editor-side view data. ID stays Nothing until ViewArbiter's OnCreate stores the added view's
' key, and Load shows empty dates as blank text.
Namespace Views
Public Class ViewUIO
    Public Property ID As Integer?
    Public Property CustomId As String
    Public Property Category As String
    Public Property Name As String
    Public Property Description As String
    Public Property IsBuiltIn As Boolean
    Public Property IsPublic As Boolean
    Public Property IsShortcut As Boolean
    Public Property TemplateId As Integer?
    Public Property CreatedBy As String
    Public Property CreatedDate As Date?
    Public Property ChangedBy As String
    Public Property ChangedDate As Date?

End Class
End Namespace
