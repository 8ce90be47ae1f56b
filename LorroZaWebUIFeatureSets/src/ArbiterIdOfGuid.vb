''' <summary>
''' Base arbiter that supports DTO's and UIO's with a ID of type Guid
''' </summary>
''' <typeparam name="DTO"></typeparam>
''' <typeparam name="UIO"></typeparam>
Public MustInherit Class ArbiterIdOfGuid(Of DTO As New, UIO As New)
    Inherits Arbiter(Of DTO, UIO)

    ''' <summary>
    ''' Shadows the Integer ID, so only this Guid decides whether a record is created.
    ''' </summary>
    Public Shadows Property ID As Guid?

    Public Overrides Function IsCreateRequired() As Boolean
        Return Not ID.HasValue
    End Function
End Class
