' Backs the entity type creation dialog with an empty model to fill in.
Imports LorroZa.Web
Imports LorroZa.Models.EntityTypes

Namespace EntityTypes
    Public Class EntityTypeCreateDialog

        Sub New()
            Me.Data = New EntityTypeModel()
        End Sub

        Public Property Data As EntityTypeModel

    End Class
End Namespace
