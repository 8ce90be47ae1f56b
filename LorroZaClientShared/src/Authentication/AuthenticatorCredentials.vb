Namespace Authentication
    ''' <summary>What a user signs in with; the Windows and Azure AD authenticators need the user name only.</summary>
    Public Class AuthenticatorCredentials
        Public Property UserName As String
        Public Property Password As String
    End Class
End Namespace
