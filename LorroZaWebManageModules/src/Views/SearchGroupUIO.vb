' Editor-side search group, whose Id stays Nothing until the group is added.
Namespace Views
Public Class SearchGroupUIO
    Public Property Id As Guid?
    Public Property Name As String
    Public Property EntTypeId As Integer?
    Public Property DocTypeId As Integer?

End Class
End Namespace
