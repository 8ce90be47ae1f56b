' Defines the built-in form field for an entity's parent, carrying the parent's id, name and type
' display data at a fixed height of 50.
Namespace Forms

    Public Class EntityParentField
        Inherits BuiltInField

        Public Sub New()

            'Default Values
            ComponentName = "Entity Parent Field"
            ComponentScript = "PDJS.Canvas.Core.Forms.EntityParentField"
            Height = 50
            MaxHeight = 50

        End Sub

        ' Hydratable Properties
        Public Property EntityTypeId As Integer?
        ''' <summary>
        ''' Nullable, so having no parent is distinct from id 0.
        ''' </summary>
        Public Property ParentId As Integer?
        Public Property ParentName As String
        Public Property ParentTypeName As String
        Public Property ParentTypeIcon As String
        Public Property IsRequiredByType As Boolean

    End Class

End Namespace
