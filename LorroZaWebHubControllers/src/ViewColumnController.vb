' Hub endpoints that edit and search the columns of the active view state, with no license query.
' Each editing action changes the view state and then calls Save before it returns 200 OK. The
' search actions build the same FindViewComponentsArgs from the term, the depth and the paging and
' sorting bound from the request, and return the finder's results as JSON dictionaries.
Imports System.Web.Mvc
Imports System.Net
Imports LorroZa.Web.Shared.Modules
Imports LorroZa.Web.Hub.Modules
Imports LorroZa.Models
Imports LorroZa.Models.Views
Imports LorroZa.Services

<IgnoreLicenseCheck>
Public Class ViewColumnController
    Inherits ViewControllerBase

    <HttpPost>
    Public Function SetWidth(ByVal columnId As String, ByVal width As Integer) As ActionResult

        ActiveViewState.SetColumnWidth(columnId, width)
        ActiveViewState.Save()

        Return New HttpStatusCodeResult(HttpStatusCode.OK)
    End Function

    <HttpPost>
    Public Function Move(ByVal columnId As String, ByVal index As Integer) As ActionResult

        ActiveViewState.MoveColumn(columnId, index)
        ActiveViewState.Save()

        Return New HttpStatusCodeResult(HttpStatusCode.OK)
    End Function

    ''' <summary>
    ''' columnId and insertAfter tell InsertDesignColumns where to place the additions. When they
    ''' are omitted, they arrive as Nothing and False.
    ''' </summary>
    Public Function AddToDesign(ByVal additions As List(Of String), Optional ByVal columnId As String = Nothing, Optional ByVal insertAfter As Boolean = False) As ActionResult
        ActiveViewState.InsertDesignColumns(additions, columnId, insertAfter)
        ActiveViewState.Save()

        Return New HttpStatusCodeResult(HttpStatusCode.OK)
    End Function

    Public Function RemoveFromDesign(ByVal columnId As String) As ActionResult
        ActiveViewState.RemoveDesignColumn(columnId)
        ActiveViewState.Save()

        Return New HttpStatusCodeResult(HttpStatusCode.OK)
    End Function

    ''' <summary>
    ''' When depth is omitted it arrives as 0.
    ''' </summary>
    <HttpGet>
    Public Function SearchDesign(ByVal term As String, Optional ByVal depth As Integer = Nothing) As ActionResult
        Dim args As New FindViewComponentsArgs With {
           .depth = depth, .term = term, .info = PageAndSort
        }

        Return Json(ActiveViewState.Finder.FindDesignColumns(args).ToDictionary, JsonRequestBehavior.AllowGet)
    End Function

    <HttpGet>
    Public Function SearchBounds(ByVal term As String, ByVal depth As Integer, ByVal textOnly As Boolean, ByVal info As PageAndSortInfo) As ActionResult
        Dim args As New FindViewComponentsArgs With {
             .depth = depth, .term = term, .info = PageAndSort
        }

        ' textOnly selects the finder's search columns; otherwise the bounds columns are returned.
        If (textOnly) Then
            Return Json(ActiveViewState.Finder.FindSearchColumns(args).ToDictionary, JsonRequestBehavior.AllowGet)
        Else
            Return Json(ActiveViewState.Finder.FindBoundsColumns(args).ToDictionary, JsonRequestBehavior.AllowGet)
        End If
    End Function
End Class
