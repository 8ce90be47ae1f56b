' Binds a session only when none is current. Dispose unbinds only a session that this instance
' bound, so nested uses leave outer sessions alone.
Imports Sydatra.Services

Public NotInheritable Class CoreSession
  Implements IDisposable

  Private _unbind As Boolean = False

  Public Sub New()
    If Not SessionManager.HasCurrentSession() Then
      SessionManager.BindSession()
      _unbind = True
    End If
  End Sub


  Public Sub Dispose() Implements IDisposable.Dispose
    If Not _unbind Then Return
    Try
      SessionManager.UnbindSession()
    Finally
      _unbind = False
    End Try
  End Sub

End Class
