' Defines an extension form field that refers to another entity, carrying its id, name, type name
' and icon, plus a view id and view state id, at fixed height 50.
Namespace Forms

    Public Class EntityField
        Inherits ExtensionField

        Public Sub New()

            'Default Values
            ComponentName = "Entity Field"
            ComponentScript = "PDJS.Canvas.Core.Forms.EntityField"
            Height = 50
            MaxHeight = 50

        End Sub

        'Hydratable Properties
        Public Property EntityId As Integer?
        Public Property EntityName As String
        Public Property EntityTypeName As String
        Public Property EntityTypeIcon As String
        Public Property ViewId As Integer
        Public Property ViewStateId As String

    End Class

End Namespace
