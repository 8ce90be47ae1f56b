' Multi-select field element whose Items and SelectedIds start as Nothing and whose default height
' is 150, taller than the single-line fields.
Imports LorroZa.Services.Canvas.Forms


Namespace Forms
    Public Class MultiSelectField
        Inherits ExtensionField

        Public Property Items As List(Of ListItemDTO)
        Public Property SelectedIds As List(Of Integer)

        Public Sub New()
            Me.ComponentName = "Multi-Select Field"
            Me.ComponentScript = "PDJS.Canvas.Core.Forms.MultiSelectField"
            Me.Height = 150
        End Sub

    End Class
End Namespace
