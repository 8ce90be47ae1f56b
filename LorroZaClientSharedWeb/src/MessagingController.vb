' Renders the shared message view for a message id, open to anonymous users.
Imports System.Web.Mvc
Imports LorroZa.Web

Public Class MessagingController
    Inherits SharedAreaController

    <AllowAnonymous()> _
    Function Message(ByVal id As String) As ActionResult
        Dim messageData As New MessageData(id)

        Return View("~/Areas/Shared/Views/Shared/Message.vbhtml", messageData)
    End Function

End Class
