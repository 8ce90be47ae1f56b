''' <summary>
''' Binds a session for the lifetime of the instance. Dispose unbinds only if the constructor's
''' BindSession call returned True, and it clears that flag even when unbinding throws, so a
''' repeated Dispose does nothing.
''' </summary>
Public NotInheritable Class CoreSession
    Implements System.IDisposable

#Region " Fields "

    Private DisposeSession As Boolean

#End Region

#Region " Constructors "

    Public Sub New()
        Me.DisposeSession = SessionManager.BindSession
    End Sub

#End Region

#Region " IDisposable Implementation "

    Public Sub Dispose() Implements IDisposable.Dispose
        If Me.DisposeSession Then
            Try
                SessionManager.UnbindSession()
            Finally
                Me.DisposeSession = False
            End Try
        End If
    End Sub

#End Region

End Class
