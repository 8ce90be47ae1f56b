' Hub endpoints that search anchor paths in the active view state and store a chosen anchor, with
' no license query. Update saves the view state right after setting the anchor.
Imports System.Web.Mvc
Imports System.Net
Imports LorroZa.Web.Shared.Modules
Imports LorroZa.Web.Hub.Modules
Imports LorroZa.Client.Shared
Imports LorroZa.Models.Views
Imports LorroZa.Services

<IgnoreLicenseCheck>
Public Class ViewAnchorController
    Inherits ViewControllerBase
    ''' <summary>
    ''' When depth is omitted it arrives as 0, because Nothing for an Integer is zero.
    ''' </summary>
    <HttpGet>
    Public Function Search(ByVal term As String, Optional ByVal depth As Integer = Nothing) As ActionResult
        Dim args As New FindViewComponentsArgs With {
           .depth = depth, .term = term, .info = PageAndSort
        }

        Return Json(ActiveViewState.Finder.FindAnchorPaths(args).Results, JsonRequestBehavior.AllowGet)
    End Function

    <HttpPost>
    Public Function Update(ByVal data As AnchorInfo) As ActionResult
        'Update
        ActiveViewState.SetAnchor(data)
        ActiveViewState.Save()
        Return New HttpStatusCodeResult(HttpStatusCode.OK)
    End Function

End Class
