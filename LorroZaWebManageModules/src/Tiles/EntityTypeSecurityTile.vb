' Declares the Entity Type Security tile, reusing the Entity Security icon. Its ViewViewer route
' is "view-viewer/EntTypeSecurity".
Namespace Tiles

    Public Class EntityTypeSecurityTile
        Inherits ModuleTile

        Protected Overrides Sub Initialize()
            Icon = "object_cube_lock.png"

            Label = "Entity Type Security"

            Description = My.Resources.Module_EntityTypeSecurity_Description
        End Sub

        Protected Overrides Sub RegisterScripts()
            ModuleScripts.Add(String.Format("view-viewer/{0}", "EntTypeSecurity"), "PD.Manage.Modules.ViewViewer", Nothing)
        End Sub

    End Class

End Namespace
