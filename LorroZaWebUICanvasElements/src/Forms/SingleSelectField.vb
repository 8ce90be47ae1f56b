' Single-select field element with Height and MaxHeight both 50 and a nullable SelectedId that
' stays Nothing until a value is set.
Imports LorroZa.Services.Canvas.Forms


Namespace Forms
    Public Class SingleSelectField
        Inherits ExtensionField

        Public Property Items As List(Of ListItemDTO)
        Public Property SelectedId As Integer?

        Public Sub New()
            Me.ComponentName = "Single Select Field"
            Me.ComponentScript = "PDJS.Canvas.Core.Forms.SingleSelectField"
            Me.Height = 50
            Me.MaxHeight = 50
        End Sub

    End Class
End Namespace
