' Turns an exception into an error-level event carrying its type name, message and full text, and
' sends it to the event service. When called within a request, it also adds the request URL and
' user agent.
Imports System.Web
Imports LorroZa.Services.Events

Namespace LorroZa
Friend NotInheritable Class EventLogger
    Private Sub New()
    End Sub

    Friend Shared Sub LogEvent(ByVal ex As Exception)
        Dim args As New AddEventDTO() With {
                        .Level = EventLevel.Error,
                        .Message = $"{ex.GetType().Name}: {ex.Message}",
                        .Details = ex.ToString
                    }

        If HttpContext.Current IsNot Nothing AndAlso
           HttpContext.Current.Request IsNot Nothing Then
            args.URL = HttpContext.Current.Request.Url.ToString
            args.UserAgent = HttpContext.Current.Request.UserAgent
        End If

        CType(New EventServiceClient(), IEventService).AddEvent(args)
    End Sub
End Class
End Namespace
