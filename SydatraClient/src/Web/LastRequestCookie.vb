Namespace Web

    ''' <summary>
    ''' A cookie holding the time (UTC, ISO 8601) of the user's last signed-in request, for the
    ''' browser client to tell how long the session has been idle. Written only when the
    ''' authenticator in use enables it.
    ''' </summary>
    Public NotInheritable Class LastRequestCookie

        Public Const CookieName As String = "LastRequest"

        Private Sub New()
        End Sub

        Public Shared Property Enabled As Boolean

        Public Shared Sub Add()
            If Not Enabled OrElse HttpContext.Current Is Nothing Then Exit Sub
            HttpContext.Current.Response.Cookies.Set(New HttpCookie(CookieName, DateTime.UtcNow.ToString("o")) With {.Path = "/"})
        End Sub

    End Class

End Namespace
