Imports System.Web.Mvc
Imports LorroZa.Client
Imports LorroZa.Client.Shared
Imports LorroZa.Web.Resources

''' <summary>
''' Every action in this controller requires the Management privilege.
''' </summary>
<RequiresPrivilege("Management")> _
Public Class HomeController
    Inherits ManageAreaController

    <HttpGet()> _
    Function Index() As ActionResult
        Return View()
    End Function

    <HttpGet()> _
    Function Menu() As ActionResult

        ' Returns the application name and the current user's display name for the menu header,
        ' using the controller's JsonNet helper rather than JsonNetResult.
        Return JsonNet(New With {
            .ApplicationName = ClientEnvironment.ApplicationName,
            .UserDisplayName = Global.LorroZa.Client.Shared.ClientEnvironment.User.DisplayName
        })
    End Function

End Class
