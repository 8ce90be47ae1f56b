''' <summary>
''' Indicates that a transaction has been rolled back.
''' </summary>
Friend NotInheritable Class RollbackException : Inherits Exception

    ''' <summary>
    ''' Carries no message or inner exception; only its type marks the rollback.
    ''' </summary>
    Public Sub New()
    End Sub

End Class
