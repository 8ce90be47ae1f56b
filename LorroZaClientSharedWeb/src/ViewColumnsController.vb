Imports LorroZa.Web
Imports LorroZa.Web.Shared.Modules
Imports System.Web.Mvc
Imports LorroZa.Models
Imports LorroZa.Models.Views
Imports System.Net
Imports Sydatra.Client.Web
Imports Sydatra.Client.Web.Serialization
Imports LorroZa.Core.Queries

''' <summary>
''' Every action works on the ActiveViewState that the base class resolves from viewStateId. Bounds,
''' design and searchable columns each follow the same pattern: Get returns the current columns with
''' anchors, Set replaces them and saves, and Search queries the view state's Finder.
''' </summary>
Public Class ViewColumnsController : Inherits ViewConfigurationController

#Region " Bounds "

    <HttpGet()> _
    Public Function GetBounds() As ActionResult
        ' The viewStateId echoed back comes from the query string. The anchors are the palette's
        ' anchor nodes, indexed by GetAnchors.
        Return JsonNetResult.GetResult(New With {
         .viewStateId = ViewStateId,
         .columns = ActiveViewState.GetBoundsColumns,
         .isAnchorable = ActiveViewState.IsAnchorable,
         .anchors = GetAnchors()})
    End Function

    <HttpPost()> _
    Public Function SetBounds(columns As List(Of ViewBoundsColumnModel)) As ActionResult
        ' A post carrying no columns binds to Nothing, which is turned into an empty list before
        ' it reaches SetBoundsColumns.
        If columns Is Nothing Then columns = New List(Of ViewBoundsColumnModel)
        ActiveViewState.SetBoundsColumns(columns)
        ' Save runs after each Set, before OK is returned, so the caller only sees success once
        ' the change has been stored.
        ActiveViewState.Save()
        Return New HttpStatusCodeResult(HttpStatusCode.OK)

    End Function

#End Region

#Region " Design "

    <HttpGet()> _
    Public Function GetDesign() As ActionResult
        Return JsonNetResult.GetResult(New With {
         .viewStateId = ViewStateId,
         .columns = ActiveViewState.GetDesignColumns,
         .isAnchorable = ActiveViewState.IsAnchorable,
         .anchors = GetAnchors()})
    End Function

    <HttpPost()> _
    Public Function SetDesign(columns As List(Of ViewDesignColumnModel)) As ActionResult
        ' As in SetBounds, a missing column list becomes an empty one before the design columns
        ' are replaced and saved.
        If columns Is Nothing Then columns = New List(Of ViewDesignColumnModel)
        ActiveViewState.SetDesignColumns(columns)
        ActiveViewState.Save()
        Return New HttpStatusCodeResult(HttpStatusCode.OK)
    End Function

#End Region

#Region " Find columns to include in bounds "

    Public Function FindBounds() As ActionResult
        ' Sends the bounds finder its settings: whether grouping applies (IsEntTypeTargetable),
        ' whether rows expand, and the query's default page size.
        Return JsonNetResult.GetResult(New With {
            .viewStateId = ViewStateId,
            .showGroup = ActiveViewState.ViewState.IsEntTypeTargetable,
            .expandable = ActiveViewState.ViewState.IsExpandable,
            .pageSize = Query.DefaultPageSize
         })
    End Function

#End Region

#Region " Find Columns to include in design "

    Public Function FindDesign() As ActionResult
        ' Returns the same settings as FindBounds, read from the same view state.
        Return JsonNetResult.GetResult(New With {
           .viewStateId = ViewStateId,
           .showGroup = ActiveViewState.ViewState.IsEntTypeTargetable,
           .expandable = ActiveViewState.ViewState.IsExpandable,
           .pageSize = Query.DefaultPageSize
        })
    End Function

#End Region

#Region " Bounds Searcher "

    <HttpPost()>
    Public Function SearchBounds(ByVal term As String, ByVal depth As Integer, ByVal exclude As HashSet(Of String)) As ActionResult
        Dim d As Dictionary(Of String, Object) = Nothing
        ' PageAndSort was bound in OnActionExecuting, so paging and sorting come from the same
        ' request values as term, depth and exclude.
        Dim args As New FindViewComponentsArgs With {
             .depth = depth,
             .term = term,
             .info = PageAndSort,
             .exclude = exclude
         }
        d = ActiveViewState.Finder.FindBoundsColumns(args).ToDictionary()
        ' The finder's result is converted to a dictionary and serialized with MVC's own Json
        ' serializer, not JsonNet.
        Return Json(d, JsonRequestBehavior.AllowGet)
    End Function

#End Region

#Region " Design Searcher "

    <HttpPost()>
    Public Function SearchDesign(ByVal term As String, ByVal depth As Integer, ByVal exclude As HashSet(Of String)) As ActionResult
        Dim d As Dictionary(Of String, Object) = Nothing
        Dim args As New FindViewComponentsArgs With {
             .depth = depth,
             .term = term,
             .info = PageAndSort,
             .exclude = exclude
         }
        d = ActiveViewState.Finder.FindDesignColumns(args).ToDictionary()
        ' Works like SearchBounds, but the design finder supplies the candidate columns.
        Return Json(d, JsonRequestBehavior.AllowGet)
    End Function

#End Region

#Region " Search Results "

    <HttpGet()> _
    Public Function GetFindInResults() As ActionResult
        Return JsonNetResult.GetResult(New With {
            .viewStateId = ViewStateId,
            .columns = ActiveViewState.GetSearchableColumns,
            .isAnchorable = ActiveViewState.IsAnchorable,
            .anchors = GetAnchors()})
    End Function

    <HttpPost()> _
    Public Function SetFindInResults(columns As List(Of ViewSearchColumnModel)) As ActionResult
        If columns Is Nothing Then columns = New List(Of ViewSearchColumnModel)
        ' A missing column list becomes an empty one before the searchable columns are replaced
        ' and saved.
        ActiveViewState.SetSearchableColumns(columns)
        ActiveViewState.Save()
        Return New HttpStatusCodeResult(HttpStatusCode.OK)

    End Function

    <HttpPost()> _
    Public Function SearchFindInResults(ByVal term As String, ByVal depth As Integer, ByVal exclude As HashSet(Of String)) As ActionResult
        Dim d As Dictionary(Of String, Object) = Nothing
        Dim args As New FindViewComponentsArgs With {
             .depth = depth,
             .term = term,
             .info = PageAndSort,
             .exclude = exclude
         }
        ' Works like SearchBounds, but FindSearchColumns supplies the candidates.
        d = ActiveViewState.Finder.FindSearchColumns(args).ToDictionary()
        Return Json(d, JsonRequestBehavior.AllowGet)
    End Function

#End Region

#Region " Anchors "

    ''' <summary>
    ''' A name and value pair that serializes to a JSON object for each anchor option.
    ''' </summary>
    Private Class ListItem
        Public Property Name As String
        Public Property Value As Integer
    End Class

    ''' <summary>
    ''' Each Value is the node's zero-based position in the anchor's enumeration, so the third node
    ''' gets 2. When the palette has no anchor, the list is empty.
    ''' </summary>
    Private Function GetAnchors() As List(Of ListItem)
        Dim items As New List(Of ListItem)()
        Dim anchor As QueryAnchor = ActiveViewState.ViewState.LoadPalette.Anchor
        If Not anchor Is Nothing Then
            Dim i As Integer = 0
            For Each node As QueryAnchor.Node In anchor
                items.Add(New ListItem With {.Name = node.Name, .Value = i})
                i += 1
            Next
        End If
        Return items
    End Function

#End Region

End Class
