' Holds nested scopes of case-insensitive string variables on a stack. The stack is created only
' when it is first pushed to. Peek returns Nothing before any push or once every scope has been
' popped.
Imports System.Collections.Generic

Friend NotInheritable Class LocalVariableStack
  Inherits Lazy(Of Stack(Of LocalVariables))

  Friend Sub New()
    ' False makes the Lazy non-thread-safe, so one instance should stay on one thread.
    MyBase.New(False)
  End Sub

  Friend Function Peek() As LocalVariables
    ' Checking IsValueCreated keeps Peek from creating the stack just to find it empty.
    If Not IsValueCreated Then Return Nothing
    If Value.Count = 0 Then Return Nothing
    Return Value.Peek()
  End Function
  Friend Sub Push(vars As LocalVariables)
    Me.Value.Push(vars)
  End Sub
  Friend Sub Pop()
    Me.Value.Pop()
  End Sub
End Class

''' <summary>
''' GetValue gives Nothing for a missing key instead of throwing.
''' </summary>
Public NotInheritable Class LocalVariables
  Inherits Dictionary(Of String, String)

  Public Sub New()
    MyBase.New(StringComparer.OrdinalIgnoreCase)
  End Sub

  Public Function Contains(key As String) As Boolean
    Return ContainsKey(key)
  End Function

  Public Function GetValue(key As String) As String
    Dim value As String = Nothing
    If TryGetValue(key, value) Then Return value
    Return Nothing
  End Function
  Public Sub SetValue(key As String, val As String)
    Me(key) = val
  End Sub
End Class
