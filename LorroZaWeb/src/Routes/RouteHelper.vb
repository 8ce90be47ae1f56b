Imports Sydatra.Client
Imports Sydatra.Client.Environment

Namespace Routes
    Public Class RouteHelper
        ''' <summary>
        ''' Captures the route root, controller and action from the view's controller, together with
        ''' extra query values, for building URLs.
        ''' </summary>
        Private Class RouteData
            Private m_routeValues As IDictionary(Of String, Object)
            Public ReadOnly Property Root As String
            Public ReadOnly Property Controller As String
            Public ReadOnly Property Action As String
            Public ReadOnly Property RouteValues As IDictionary(Of String, Object)
                Get
                    Return m_routeValues
                End Get
            End Property
            Public Sub New(view As System.Web.Mvc.WebViewPage, Optional routeValues As Object = Nothing)
                ' Only a ControllerBase supplies RouteRoot. For any other controller, Root,
                ' Controller and Action stay Nothing, and String.Format writes them as empty text.
                Dim baseController As ControllerBase = TryCast(view.ViewContext.Controller, ControllerBase)
                Dim controllerContext As System.Web.Mvc.ControllerContext = Nothing

                If baseController IsNot Nothing Then
                    controllerContext = view.ViewContext.Controller.ControllerContext

                    Root = baseController.RouteRoot
                    Controller = controllerContext.RouteData.Values("controller").ToString()
                    Action = controllerContext.RouteData.Values("action").ToString()
                End If

                ' ObjectToDictionary turns an anonymous object's properties into key/value pairs.
                ' It gives an empty dictionary for Nothing.
                m_routeValues = System.Web.Mvc.HtmlHelper.ObjectToDictionary(routeValues)
            End Sub

            ''' <summary>
            ''' Builds a query string from the route values in dictionary order, skipping Nothing
            ''' values and escaping keys and values. For example, New With {.id = 5, .q = "a b"}
            ''' gives "?id=5&amp;q=a%20b". When there are no usable values, the result is an empty
            ''' string.
            ''' </summary>
            Public Function GetFragments() As String
                Dim fragment As String = String.Empty

                For Each key As String In RouteValues.Keys
                    Dim value As Object = RouteValues(key)

                    If value IsNot Nothing Then
                        ' The first value written opens with "?", and later ones are joined with
                        ' "&".
                        If fragment = String.Empty Then
                            fragment += String.Format("?{0}={1}", Uri.EscapeDataString(key), Uri.EscapeDataString(value.ToString()))
                        Else
                            fragment += String.Format("&{0}={1}", Uri.EscapeDataString(key), Uri.EscapeDataString(value.ToString()))
                        End If
                    End If
                Next

                Return fragment
            End Function
        End Class

        ''' <summary>
        ''' Each overload builds Root/Controller/Action and passes it to
        ''' ClientEnvironment.ResolveUrl. The root always comes from the current controller, and
        ''' only the controller or action arguments given replace the current ones.
        ''' </summary>
        Public Shared Function Resolve(view As System.Web.Mvc.WebViewPage) As String
            Dim route As RouteData = New RouteData(view)
            Return ClientEnvironment.ResolveUrl(String.Format("{0}/{1}/{2}", route.Root, route.Controller, route.Action))
        End Function

        Public Shared Function Resolve(view As System.Web.Mvc.WebViewPage, routeValues As Object) As String
            Dim route As RouteData = New RouteData(view, routeValues)
            Return ClientEnvironment.ResolveUrl(String.Format("{0}/{1}/{2}{3}", route.Root, route.Controller, route.Action, route.GetFragments()))
        End Function

        ''' <summary>
        ''' Passing a String as the second argument selects this action overload rather than the
        ''' routeValues one, because String is the more specific match than Object.
        ''' </summary>
        Public Shared Function Resolve(view As System.Web.Mvc.WebViewPage, [action] As String) As String
            Dim route As RouteData = New RouteData(view)
            Return ClientEnvironment.ResolveUrl(String.Format("{0}/{1}/{2}", route.Root, route.Controller, [action]))
        End Function

        Public Shared Function Resolve(view As System.Web.Mvc.WebViewPage, [action] As String, routeValues As Object) As String
            Dim route As RouteData = New RouteData(view, routeValues)
            Return ClientEnvironment.ResolveUrl(String.Format("{0}/{1}/{2}{3}", route.Root, route.Controller, [action], route.GetFragments()))
        End Function

        Public Shared Function Resolve(view As System.Web.Mvc.WebViewPage, controller As String, [action] As String) As String
            Dim route As RouteData = New RouteData(view)
            Return ClientEnvironment.ResolveUrl(String.Format("{0}/{1}/{2}", route.Root, controller, [action]))
        End Function

        Public Shared Function Resolve(view As System.Web.Mvc.WebViewPage, controller As String, [action] As String, routeValues As Object) As String
            Dim route As RouteData = New RouteData(view, routeValues)
            Return ClientEnvironment.ResolveUrl(String.Format("{0}/{1}/{2}{3}", route.Root, controller, [action], route.GetFragments()))
        End Function

    End Class
End Namespace
