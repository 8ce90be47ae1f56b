Imports System.Web.Mvc
Imports System.Web.Mvc.Html
Imports System.Web.Routing

Public Class ManageAreaRegistration
    Inherits AreaRegistration

#Region " Properties "

    ''' <summary>
    ''' ASP.NET MVC uses this name to tag the routes registered below as belonging to the Manage
    ''' area.
    ''' </summary>
    Public Overrides ReadOnly Property AreaName() As String
        Get
            Return "Manage"
        End Get
    End Property

#End Region

#Region " Methods "

    Public Overrides Sub RegisterArea(ByVal context As System.Web.Mvc.AreaRegistrationContext)

        ' Mapped before the general route so that Manage/Canvas/... URLs match here first. The
        ' namespace list limits controller lookup to the Canvas namespace below this class's own
        ' namespace; for a class in namespace X the route searches X.Canvas.
        context.MapRoute("Manage/Canvas", _
                          "Manage/Canvas/{controller}/{action}/{id}", _
                          New With {.controller = "Home", .action = "Index", .id = UrlParameter.Optional}, _
                          New String() {String.Format("{0}.Canvas", MyBase.GetType().Namespace)})

        ' Route for the rest of the area: with no controller segment Home/Index is used, and the
        ' id segment may be left out.
        context.MapRoute("Manage", _
                          "Manage/{controller}/{action}/{id}", _
                          New With {.controller = "Home", .action = "Index", .id = UrlParameter.Optional})

    End Sub

#End Region

End Class
