' Base class for exceptions that carry a message screen. Each constructor builds a MessageData,
' which caches itself by ID, and sets the HTTP status to BadRequest. RedirectUrl points to the
' shared Message page, and Redirects tells whether to go there; it is True unless a subclass
' clears it. ViewToString renders a view to a string instead, using the Message view and
' MessageData by default.
Imports System.Web
Imports System.Web.Mvc
Imports System.IO
Imports System.Net
Imports Sydatra.Client.Environment

Public MustInherit Class CommonException : Inherits Exception

    ''' <summary>
    ''' Defaults to True, and only subclasses can change it through the protected setter.
    ''' </summary>
    Private _redirects As Boolean = True
    Public _statusCode As HttpStatusCode
    Public Property MessageData As MessageData
    Public Property ForceMessageScreen As Boolean

    Public Sub New()
        Me.New("", "", "", "")
    End Sub

    Public Sub New(icon As String, tagline As String, title As String, message As String)
        Me.MessageData = New MessageData(icon, tagline, title, message)
        Me.StatusCode = HttpStatusCode.BadRequest
    End Sub

    ''' <summary>
    ''' The params are applied with String.Format to each of the four texts inside MessageData.
    ''' </summary>
    Public Sub New(icon As String, tagline As String, title As String, message As String, params As String())
        Me.MessageData = New MessageData(icon, tagline, title, message, params)
        Me.StatusCode = HttpStatusCode.BadRequest
    End Sub

    Public ReadOnly Property RedirectUrl As String
        Get
            Return ClientEnvironment.ResolveUrl("~/Shared/Messaging/Message")
        End Get
    End Property

    Public Property Redirects As Boolean
        Get
            Return _redirects
        End Get
        Protected Set(value As Boolean)
            _redirects = value
        End Set
    End Property

    Public Property StatusCode As HttpStatusCode
        Get
            Return _statusCode
        End Get
        Protected Set(value As HttpStatusCode)
            _statusCode = value
        End Set
    End Property

    Public Function ViewToString(controller As Controller) As String
        Return ViewToString(controller, "~/Areas/Shared/Views/Shared/Message.vbhtml", Me.MessageData)
    End Function


    Public Shared Function ViewToString(controller As Controller, viewName As String, model As Object) As String
        ' The model is written into the controller's own ViewData, so it replaces that
        ' controller's model for the rest of the request.
        controller.ViewData.Model = model


        Dim writer As New StringWriter()
        ' viewName must resolve to a partial view; otherwise the result's View is Nothing and
        ' rendering fails.
        Dim viewResult As ViewEngineResult = ViewEngines.Engines.FindPartialView(controller.ControllerContext, viewName)
        Dim viewContext As New ViewContext(controller.ControllerContext, viewResult.View, controller.ViewData, controller.TempData, writer)
        viewResult.View.Render(viewContext, writer)
        ' Hands the view back to its engine once it has rendered into the StringWriter.
        viewResult.ViewEngine.ReleaseView(controller.ControllerContext, viewResult.View)
        Return writer.GetStringBuilder().ToString()
    End Function


End Class
