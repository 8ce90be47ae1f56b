' Returns the value of a session-local variable whose name is the key after the tag, failing when
' the name is absent.
Namespace Handlers

  Friend NotInheritable Class LocalVariableHandler
    Inherits DataTagHandler (Of LocalVariableHandler)

    Protected Overrides ReadOnly Property Keys As IEnumerable(Of String)
      Get
        Return New String() {"var"}
      End Get
    End Property

    Public Overrides Function GetData(path As DataTagPath) As Object
      If Not path.HasNext() Then
        Throw New DataTagException(DataTagError.MissingObjectID, path.URL, "Variable name must be specified!")
      End If

      Dim key As String = path.GetNextKey()
      Dim vars As LocalVariables = path.Session.GetVariables()
      ' A session with no variable store and a store lacking the name both raise the same
      ' ObjectNotFound error.
      If vars Is Nothing OrElse Not vars.Contains(key) Then
        Throw New DataTagException(DataTagError.ObjectNotFound, path.URL, "Variable '{0}' not found.", key)
      End If

      Return vars.GetValue(key)
    End Function

  End Class

End Namespace
