''' <summary>
''' Base arbiter that supports DTO's and UIO's with a ID of type Integer
''' </summary>
''' <typeparam name="DTO"></typeparam>
''' <typeparam name="UIO"></typeparam>
Public MustInherit Class ArbiterIdOfInt(Of DTO As New, UIO As New)
    Inherits Arbiter(Of DTO, UIO)

    ''' <summary>
    ''' Shadows the base ID, and this override reads the shadowing one.
    ''' </summary>
    Public Shadows Property ID As Integer?

    Public Overrides Function IsCreateRequired() As Boolean
        Return Not ID.HasValue
    End Function
End Class
