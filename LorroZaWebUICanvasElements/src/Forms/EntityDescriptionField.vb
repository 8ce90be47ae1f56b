' Built-in form field for a description, with a height of 50, its own client script and a plain
' string Value.
Namespace Forms
    Public Class EntityDescriptionField
        Inherits BuiltInField

        Sub New()
            ComponentName = "Description Field"
            ComponentScript = "PDJS.Canvas.Core.Forms.EntityDescriptionField"
            Me.Height = 50
        End Sub

        Public Property Value As String
    End Class
End Namespace
