''' <summary>
''' Error entry on an element: numeric code, message, optional component, recoverable unless set
''' otherwise.
''' </summary>
Public Class ElementError

    Public Sub New()
    End Sub

    Public Property Code() As Integer
    Public Property ComponentID() As Guid?
    Public Property Message() As String

    Public Property Recoverable() As Boolean = True

End Class
