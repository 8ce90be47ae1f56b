' Declares the Group Members tile. Initialize sets its icon, label and description.
' RegisterScripts binds ViewViewer to "view-viewer/GroupMembers".
Imports System.Web.Mvc.Html

Namespace Tiles

    Public Class GroupMembersTile
        Inherits ModuleTile

        Protected Overrides Sub Initialize()
            Icon = "users5.png"

            Label = "Group Members"

            Description = My.Resources.Module_GroupMembers_Description
        End Sub

        Protected Overrides Sub RegisterScripts()
            ModuleScripts.Add(String.Format("view-viewer/{0}", "GroupMembers"), "PD.Manage.Modules.ViewViewer", Nothing)
        End Sub

    End Class

End Namespace
