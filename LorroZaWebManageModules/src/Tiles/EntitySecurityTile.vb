' Declares the Entity Security tile. RegisterScripts binds the shared ViewViewer script to the
' route "view-viewer/EntitySecurity".
Namespace Tiles

    Public Class EntitySecurityTile
        Inherits ModuleTile

        Protected Overrides Sub Initialize()
            Icon = "object_cube_lock.png"

            Label = "Entity Security"

            Description = My.Resources.Module_EntitySecurity_Description
        End Sub

        Protected Overrides Sub RegisterScripts()
            ModuleScripts.Add(String.Format("view-viewer/{0}", "EntitySecurity"), "PD.Manage.Modules.ViewViewer", Nothing)
        End Sub

    End Class

End Namespace
