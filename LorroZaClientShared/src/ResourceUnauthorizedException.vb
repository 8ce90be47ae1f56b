''' <summary>
''' Signals denied access with a fixed icon file, "Access Denied" as tagline and title, and the
''' Unauthorized_Read resource text.
''' </summary>
Public Class ResourceUnauthorizedException
    Inherits UnauthorizedException

    Public Sub New()
        MyBase.New("SIGN_FORBIDDEN.PNG", "Access Denied", "Access Denied", My.Resources.Resources.Unauthorized_Read)
    End Sub

End Class
