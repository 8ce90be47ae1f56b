' Defines an extension form field holding a yes/no value, sized at height 50, which is also its
' cap.
Namespace Forms

    Public Class BooleanField
        Inherits ExtensionField

        Public Sub New()

            'Default Values
            ComponentName = "Boolean Field"
            ComponentScript = "PDJS.Canvas.Core.Forms.BooleanField"
            Height = 50
            MaxHeight = 50

        End Sub

        'Hydratable Properties
        Public Property ItemIcon As String
        Public Property ItemLabel As String
        ''' <summary>
        ''' Nullable, so it can be unset.
        ''' </summary>
        Public Property Value As Boolean?

    End Class

End Namespace
