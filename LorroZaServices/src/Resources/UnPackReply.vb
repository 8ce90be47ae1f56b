Namespace Resources
  Public NotInheritable Class UnPackReply
    Inherits TaskReply

    ''' <summary>
    ''' Private, and NotInheritable blocks subclasses, so only this class can call TaskReply's
    ''' protected constructor.
    ''' </summary>
    Private Sub New()
    End Sub

  End Class
End Namespace
