' Declares a tile for all selection lists and their items. Initialize sets its icon, label and
' description. RegisterScripts binds the ViewViewer script to "view-viewer/SelectionListItemsAll".
Namespace Tiles

    Public Class AllSelectionListsTile
        Inherits ModuleTile

        Protected Overrides Sub Initialize()
            Icon = "radio_button_group.png"

            Label = "All Selection Lists and Items"

            Description = My.Resources.Module_AllSelectionLists_Description
        End Sub

        Protected Overrides Sub RegisterScripts()
            ModuleScripts.Add(String.Format("view-viewer/{0}", "SelectionListItemsAll"), "PD.Manage.Modules.ViewViewer", Nothing)
        End Sub

    End Class

End Namespace
