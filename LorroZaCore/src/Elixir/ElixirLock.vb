Imports System.Threading

Namespace Elixir

  ''' <summary>
  ''' Lets one licence operation (applying or updating the licences) run at a time: another one
  ''' waits, and says so through its task's action, until the first is disposed.
  ''' </summary>
  Public NotInheritable Class ElixirLock
    Implements IDisposable

    Private Shared ReadOnly Gate As New SemaphoreSlim(1, 1)

    Private Held As Boolean

    Public Sub New(setAction As Action(Of String, Object()))
      If Not Gate.Wait(0) Then
        setAction?.Invoke("Waiting for another license task ...", New Object() {})
        Gate.Wait()
      End If
      Held = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
      If Held Then
        Held = False
        Gate.Release()
      End If
    End Sub

  End Class

End Namespace
