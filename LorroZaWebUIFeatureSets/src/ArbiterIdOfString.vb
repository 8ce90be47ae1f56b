''' <summary>
''' Base arbiter that supports DTO's and UIO's with a ID of type String
''' </summary>
''' <typeparam name="DTO"></typeparam>
''' <typeparam name="UIO"></typeparam>
Public MustInherit Class ArbiterIdOfString(Of DTO As New, UIO As New)
    Inherits Arbiter(Of DTO, UIO)

    ''' <summary>
    ''' Shadows the Integer ID with a text key.
    ''' </summary>
    Public Shadows Property ID As String

    Public Overrides Function IsCreateRequired() As Boolean
        ' An empty string counts as no ID, so "" leads to create.
        Return String.IsNullOrEmpty(ID)
    End Function
End Class
