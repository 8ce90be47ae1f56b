' Declares the Built-In Views tile, which has its own route and script, "view-builtins" and
' ViewBuiltIn, rather than the shared ViewViewer.
Imports LorroZa.Client.Shared

Namespace Tiles

    Public Class BuiltInViewsTile
        Inherits ModuleTile

        Protected Overrides Sub Initialize()
            Icon = "spreadsheet_gearwheel.png"

            Label = "Built-In Views"

            Description = My.Resources.Module_BuiltInViews_Description
        End Sub

        Protected Overrides Sub RegisterScripts()
            ModuleScripts.Add("view-builtins", "PD.Manage.Modules.ViewBuiltIn", Nothing)
        End Sub

        ''' <summary>
        ''' The tile meets its load conditions only when the current user's roles contain "System
        ''' Administrators".
        ''' </summary>
        Public Overrides Function MeetsLoadConditions() As Boolean
            Return ClientEnvironment.User.Roles.Contains("System Administrators")
        End Function

    End Class

End Namespace
