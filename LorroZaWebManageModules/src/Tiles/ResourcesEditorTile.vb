' Declares the Resources tile and its resource editor script. Unlike most tiles here, it sets no
' Description.
Namespace Tiles

    Public Class ResourcesEditorTile
        Inherits ModuleTile

        Protected Overrides Sub Initialize()
            Icon = "folders.png"

            Label = "Resources"
        End Sub

        Protected Overrides Sub RegisterScripts()
            ModuleScripts.Add("resources-editor", "PD.Manage.Modules.Resources.ResourceEditor", Nothing)
        End Sub

    End Class

End Namespace
