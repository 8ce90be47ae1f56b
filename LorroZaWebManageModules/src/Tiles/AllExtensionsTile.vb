' Declares a tile for all extensions and their columns. Initialize sets its icon, label and
' resource-based description. RegisterScripts binds the ViewViewer script to the route
' "view-viewer/ExtensionColumnsAll".
Namespace Tiles

    Public Class AllExtensionsTile
        Inherits ModuleTile

        Protected Overrides Sub Initialize()
            Icon = "tables.png"

            Label = "All Extensions and Columns"

            Description = My.Resources.Module_AllExtensions_Description
        End Sub

        Protected Overrides Sub RegisterScripts()
            ModuleScripts.Add(String.Format("view-viewer/{0}", "ExtensionColumnsAll"), "PD.Manage.Modules.ViewViewer", Nothing)
        End Sub

    End Class

End Namespace
