' Defines the built-in form field holding an entity's name as text, fixed at height 50 and marked
' as required from construction.
Namespace Forms

    Public Class EntityNameField
        Inherits BuiltInField

        Public Sub New()

            'Default Values
            ComponentName = "Name Field"
            ComponentScript = "PDJS.Canvas.Core.Forms.EntityNameField"
            Height = 50
            MaxHeight = 50

            'Settings
            IsRequired = True

        End Sub

        'Hydratable Properties
        Public Property Value As String

    End Class

End Namespace
