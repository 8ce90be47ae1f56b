' Cannot be created or derived. It exposes TaskReply's action enums and tag constants under this
' name.
Namespace Resources
  Public NotInheritable Class MoveReply
    Inherits TaskReply

    Private Sub New()
    End Sub

  End Class
End Namespace
