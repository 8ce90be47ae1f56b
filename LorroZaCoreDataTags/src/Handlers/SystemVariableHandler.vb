' Loads the system variable named by the next key and returns its object value, raising
' ObjectNotFound when no variable has that name.
Imports LorroZa.Core.Variables

Namespace Handlers

  Friend NotInheritable Class SystemVariableHandler
    Inherits DataTagHandler (Of SystemVariableHandler)

    Protected Overrides ReadOnly Property Keys As IEnumerable(Of String)
      Get
        Return New String() {"var"}
      End Get
    End Property

    Public Overrides Function GetData(path As DataTagPath) As Object
      ' The variable name is the key that follows the tag, not the path value.
      Dim name As String = path.GetNextKey()
      Dim var As SystemVariable = SystemVariable.Load(name)
      If var Is Nothing Then
        Throw New DataTagException(DataTagError.ObjectNotFound, path.URL, "System variable '{0}' not found.", name)
      End If

      ' The value is returned as an object, not converted to text here.
      Return var.GetObjectValue(False)
    End Function

  End Class

End Namespace
