Namespace Authentication
    ''' <summary>
    ''' Holds a read-only outcome of a login attempt. Error may be Nothing even when Success is
    ''' False, as happens for an empty user name in the Azure AD authenticator.
    ''' </summary>
    Public Class LoginResult
        Public Sub New(success As Boolean, Optional [error] As LoginError = Nothing)
            Me._Success = success
            Me._Error = [error]
        End Sub
        Public ReadOnly Property Success() As Boolean
            Get
                Return _Success
            End Get
        End Property
        Private _Success As Boolean

        Public ReadOnly Property [Error]() As LoginError
            Get
                Return _Error
            End Get
        End Property
        Private _Error As LoginError
    End Class
End Namespace
