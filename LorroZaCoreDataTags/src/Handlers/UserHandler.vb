' Resolves a "user" tag: a blank value means the current user, any other value is loaded as a user
' name, and the remaining path is formatted by the shared GetUserData helper.
Imports LorroZa.Core.Security

Namespace Handlers

  Friend NotInheritable Class UserHandler
    Inherits DataTagHandler (Of UserHandler)

    Protected Overrides ReadOnly Property Keys As IEnumerable(Of String)
      Get
        Return New String() {"user"}
      End Get
    End Property

    Public Overrides Function GetData(path As DataTagPath) As Object
      Dim usr As User = Nothing

      If String.IsNullOrWhiteSpace(path.Value) Then
        ' This branch raises no not-found error; whatever GetCurrentUser returns is passed on.
        usr = User.GetCurrentUser()
      Else
        usr = User.LoadByName(path.Value)
        If usr Is Nothing Then
          Throw New DataTagException(DataTagError.ObjectNotFound, path.URL, "User '{0}' not found.", path.Value)
        End If
      End If

      Return DataTagHandler.GetUserData(path, usr)
    End Function

  End Class

End Namespace
