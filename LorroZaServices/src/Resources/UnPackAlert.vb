Namespace Resources
  Public NotInheritable Class UnPackAlert
    Inherits TaskAlert

    ''' <summary>
    ''' Private, and the class is NotInheritable, so only code inside this class can create
    ''' instances.
    ''' </summary>
    Private Sub New()
    End Sub

  End Class
End Namespace
