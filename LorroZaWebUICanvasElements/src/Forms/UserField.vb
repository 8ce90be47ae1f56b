' User field element holding a nullable user ID and name plus a view reference. Height and
' MaxHeight are both 50, and the non-nullable ViewId defaults to 0.
Namespace Forms
    Public Class UserField
        Inherits ExtensionField
        Public Property UserId As Integer?
        Public Property UserName As String

        Public Property ViewId As Integer
        Public Property ViewStateId As String

        Public Sub New()
            Me.ComponentName = "User Field"
            Me.ComponentScript = "PDJS.Canvas.Core.Forms.UserField"
            Me.Height = 50
            Me.MaxHeight = 50
        End Sub

    End Class

End Namespace
