''' <summary>
''' Combines a session scope with a transaction scope, and omits the transaction when
''' withTransaction is False, so one using block binds a session and commits or rolls back its work.
''' Dispose ends the transaction before the session, and the nested Finally blocks release the
''' session even if committing throws.
''' </summary>
Public NotInheritable Class DataSession
    Implements System.IDisposable

#Region " Fields "

    Private Session As CoreSession
    Private Transaction As CoreTransaction

#End Region

#Region " Constructors "

    Public Sub New()
        Me.Session = New CoreSession()
        Me.Transaction = New CoreTransaction()
    End Sub

    Public Sub New(ByVal withTransaction As Boolean)
        Me.Session = New CoreSession()
        If withTransaction Then
            Me.Transaction = New CoreTransaction()
        End If
    End Sub

#End Region

#Region " IDisposable Implementation "

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            If Me.Transaction IsNot Nothing Then
                Me.Transaction.Dispose()
                Me.Transaction = Nothing
            End If
        Finally
            If Me.Session IsNot Nothing Then
                Try
                    Me.Session.Dispose()
                Finally
                    Me.Session = Nothing
                End Try
            End If
        End Try
    End Sub

#End Region

End Class
