''' <summary>
''' Indicates that a transaction has been rolled back.
''' </summary>
Friend NotInheritable Class RollbackException : Inherits Exception

    ''' <summary>
    ''' Carries no message or inner exception; only its type marks the rollback. The current
    ''' transaction is rolled back here, as the CoreTransaction that it unwinds through would do
    ''' where the runtime tells that an exception is unwinding (Mono can't).
    ''' </summary>
    Public Sub New()
        CoreTransaction.Rollback()
    End Sub

End Class
