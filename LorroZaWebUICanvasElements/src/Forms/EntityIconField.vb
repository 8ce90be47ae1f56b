' Built-in form field for an icon, with its height and maximum height both set to 50 and a plain
' string Value.
Namespace Forms
    Public Class EntityIconField
        Inherits BuiltInField

        Sub New()
            ComponentName = "Icon Field"
            ComponentScript = "PDJS.Canvas.Core.Forms.EntityIconField"
            Me.Height = 50
            Me.MaxHeight = 50
        End Sub

        Public Property Value As String
    End Class
End Namespace
