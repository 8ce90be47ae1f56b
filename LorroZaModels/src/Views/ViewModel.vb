Imports System.Web.Mvc
Imports Sydatra.Data.Entities
Imports LorroZa.Cms
Imports LorroZa.Core
Imports LorroZa.Core.Queries
Imports LorroZa.Core.Security
Imports LorroZa.Web
Imports LorroZa.Web.Controls
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Drawing
Imports Sydatra.Data
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json


Namespace Views

''' <summary>
''' Holds a grid's configuration derived from a ViewState. The parameterless constructor leaves the
''' defaults: empty lists, no search, page 1, page size 50 and no Settings.
''' </summary>
Public Class ViewConfgurationModel
    ''' <summary>
    ''' Keeps the source state out of JSON output, so only the derived columns, sort, filters, keys,
    ''' paging and settings are serialized.
    ''' </summary>
    <JsonIgnore>
    Private Property ViewState As ViewState

    Public Property Columns As New List(Of GridColumn)

    Public Property Sort As New List(Of PageAndSortInfo.SortInfo)

    Public Property Filters As New List(Of String)

    Public Property Search As Boolean = False

    Public Property Keys As New List(Of String)

    Public Property Page As Integer = 1

    Public Property PageSize As Integer = 50

    Public Property Settings As ViewSettings

    Public Sub New()

    End Sub

    Public Sub New(state As ViewState)
        ' The state must be assigned before Populate runs, because Populate reads everything
        ' through this property.
        ViewState = state
        Populate()
    End Sub

    ''' <summary>
    ''' Column, sort and filter order follows the design's own lists. The 50 set on the property is
    ''' replaced by Query.DefaultPageSize. Page is not touched and stays 1.
    ''' </summary>
    Private Sub Populate()
        Dim palette = ViewState.LoadPalette()
        For Each col In ViewState.Design.Columns
            ' The factory chooses the GridColumn subtype for each design column, for example a
            ' tags column, which renders through a client template.
            Dim column = GridColumnFactory.Create(col, col.QueryColumn)
            Columns.Add(column)
        Next
        For Each order In ViewState.Design.OrderBy
            ' Only Ascending maps to "asc"; every other direction becomes "desc". For example, an
            ' order with Id "7" and Descending yields SortInfo("7", "desc").
            If order.Direction = OrderDirection.Ascending Then
                Sort.Add(New PageAndSortInfo.SortInfo(order.Id, "asc"))
            Else
                Sort.Add(New PageAndSortInfo.SortInfo(order.Id, "desc"))
            End If
        Next
        For Each filter In ViewState.Design.ColumnFilters
            Filters.Add(filter.Id)
        Next
        ' Key column ids come from the palette, not from the design, so keys can include columns
        ' that are not displayed.
        For Each k In palette.KeyColumns
            Keys.Add(k.Id)
        Next
        Search = ViewState.HasSearchableColumns()
        PageSize = Query.DefaultPageSize
        Settings = New ViewSettings(ViewState)
    End Sub

End Class

Public Class GridColumnStyle
    Public Enum VerticalAlign
        Top
        Middle
        Bottom
    End Enum

    Public Enum HorizontalAlign
        Center
        Left
        Right
    End Enum

    Public Property VerticalAlignment As VerticalAlign = VerticalAlign.Top

    Public Property HorizontalAlignment As HorizontalAlign = HorizontalAlign.Left

    Public Property BackColor As Color = Color.Empty

    Public Property FontFamily As String

    Public Property PaddingLeft As Integer?

    Public Property PaddingRight As Integer?

    Public Property PaddingTop As Integer?

    Public Property PaddingBottom As Integer?

    Public Property Styles As New Dictionary(Of String, String)

    Public Property WrapText As Boolean = True

    ''' <summary>
    ''' Writes into the shared Styles dictionary and never removes keys. Entries a caller added
    ''' under other names survive, and a padding emitted once stays after the property is reset to
    ''' Nothing. Enum names are emitted as they are. With Right, Top, PaddingLeft 4 and WrapText
    ''' False, the output contains text-align:Right, vertical-align:Top, padding-left:4px and
    ''' white-space:nowrap, joined by semicolons.
    ''' </summary>
    Overrides Function ToString() As String
        Styles("text-align") = HorizontalAlignment.ToString()
        Styles("vertical-align") = VerticalAlignment.ToString()
        If Not String.IsNullOrWhiteSpace(FontFamily) Then
            Styles("font-family") = FontFamily
        End If
        If PaddingLeft.HasValue Then
            Styles("padding-left") = $"{PaddingLeft}px"
        End If
        If PaddingRight.HasValue Then
            Styles("padding-right") = $"{PaddingRight}px"
        End If
        If PaddingTop.HasValue Then
            Styles("padding-top") = $"{PaddingTop}px"
        End If
        If PaddingBottom.HasValue Then
            Styles("padding-bottom") = $"{PaddingBottom}px"
        End If
        ' Color.Empty is the default, so no background is emitted unless a color was set. ToHtml
        ' gives a color name for known colors and #RRGGBB otherwise.
        If BackColor <> Color.Empty Then
            Styles("background-color") = System.Drawing.ColorTranslator.ToHtml(BackColor)
        End If
        If Not WrapText Then
            Styles("white-space") = "nowrap"
        End If
        Return String.Join(";", (From style In Styles Select style.Key & ":" & style.Value).ToArray())
    End Function
End Class

Public Class ViewBoundsModel
    Public Property columns As New List(Of ColumnModel)
    Public Property conditions As New List(Of ConditionModel)
    Public Property search As New List(Of ColumnModel)
End Class

Public Class ConditionModel
    Public Property Type As String
    Public Property Enabled As Boolean
    Public Property Conditions As New List(Of ConditionModel)
    Public Property Filters As New List(Of FilterModel)

    ''' <summary>
    ''' Nested Conditions and Filters go in as their typed lists, not converted dictionaries. Only
    ''' this level gets lowercase keys.
    ''' </summary>
    Public Function ToDictionary() As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {
                {"type", Type},
                {"enabled", Enabled},
                {"conditions", Conditions},
                {"filters", Filters}
            }
    End Function
End Class

Public Class ColumnModel
    Public Property name As String
    Public Property id As String
End Class
Public Class FilterModelBinder
    Inherits DefaultModelBinder

    ''' <summary>
    ''' Runs after default binding. If a "filter" value is posted, it is read as a JSON FilterModel,
    ''' and its five fields overwrite whatever default binding set. If no such value is posted, the
    ''' default-bound values stay.
    ''' </summary>
    Protected Overrides Sub OnModelUpdated(controllerContext As ControllerContext, bindingContext As ModelBindingContext)
        Dim filter = CType(bindingContext.Model, FilterModel)
        Dim strFilter As String = GetValue(Of String)(bindingContext, "filter")
        Dim serializer As New JavaScriptSerializer()
        If strFilter IsNot Nothing Then
            Dim F = serializer.Deserialize(Of FilterModel)(strFilter)
            filter.enabled = F.enabled
            filter.id = F.id
            filter.[operator] = F.[operator]
            filter.value = F.value
            filter.verse = F.verse
            F = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing, the default of T, when the key is absent. Conversion failures from
    ''' ConvertTo are not caught here.
    ''' </summary>
    Protected Overloads Function GetValue(Of T)(ByVal bindingContext As ModelBindingContext, ByVal key As String) As T
        Dim result As ValueProviderResult = Nothing
        result = bindingContext.ValueProvider.GetValue(key)
        If result Is Nothing Then Return Nothing
        Return CType(result.ConvertTo(GetType(T)), T)
    End Function

End Class

Public Class ViewDesignModel

    Public Property columns As New List(Of ColumnModel)

    Public Property conditions As New List(Of ConditionModel)

End Class

Public Class ViewModel
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Copies display fields from the state's view. The view must have a Template, since its Id is
    ''' read unconditionally.
    ''' </summary>
    Public Sub New(viewState As ViewState)
        With viewState.View
            Category = .Category
            CustomId = .CustomId
            Description = .Description
            IsPublic = .IsPublic
            Name = .Name
            ViewId = .Id
            ViewTemplateId = .Template.Id
        End With
    End Sub

    <StringLength(50)>
    Public Property Category As String

    <StringLength(50)>
    <DisplayName("Custom ID")>
    Public Property CustomId As String

    <StringLength(1000)>
    Public Property Description As String

    Public Property IsPublic As Boolean

    <StringLength(255)>
    <Required>
    Public Property Name As String

    Public Property ViewId As Integer?

    <Required>
    Public Property ViewTemplateId As Integer?

    ''' <summary>
    ''' A string that parses as an integer is always treated as a numeric Id, otherwise as a custom
    ''' id. So "42" loads Id 42, and "sales" looks up custom id "sales". A view that cannot be found
    ''' raises a rule violation instead of returning Nothing.
    ''' </summary>
    Public Shared Function LoadView(id As String) As Core.Queries.View
        Dim loadedView As Core.Queries.View = Nothing
        Dim i As Integer = 0
        If Int32.TryParse(id, i) Then
            loadedView = PersistableBase(Of Core.Queries.View, Integer).Load(CInt(id))
        Else
            loadedView = ElementWithCustomId(Of Core.Queries.View, Integer).Load(id)
        End If
        If loadedView Is Nothing Then
            RuleViolationManager.Throw("The requested view no longer exists.")
        End If
        Return loadedView
    End Function

    ''' <summary>
    ''' Permission checks run before any change: Source views only by an administrator, User views
    ''' only by their owner, and any other type is always refused. With deleteLinked set, linked
    ''' views are deleted too; otherwise they are unlinked first, so they outlive this view.
    ''' </summary>
    Public Shared Sub Delete(id As Integer, deleteLinked As Boolean)
        Dim currentUser = User.GetCurrentUser()
        Dim loadedView = PersistableBase(Of Core.Queries.View, Integer).Load(id)
        Select Case loadedView.Type
            Case Core.Queries.ViewType.Source
                If Not currentUser.IsAdmin() Then
                    RuleViolationManager.Throw("This view may only be deleted by an administrator!")
                End If
            Case Core.Queries.ViewType.User
                If currentUser.Id <> loadedView.Owner.Id Then
                    RuleViolationManager.Throw("This view may only be deleted by its owner!")
                End If
            Case Else
                RuleViolationManager.Throw("This view is required by the system and may not be deleted!")
        End Select
        If deleteLinked Then
            loadedView.DeleteLinkedViews()
            loadedView.Delete()
        Else
            loadedView.UnlinkLinkedViews()
            loadedView.Delete()
        End If
    End Sub

    ''' <summary>
    ''' ViewTemplateId must have a value, or .Value throws. The custom id is applied before Persist,
    ''' so a clash throws before anything is stored. ViewId is filled afterwards, so the caller can
    ''' read the new Id.
    ''' </summary>
    Public Sub Create()
        Dim template = PersistableBase(Of QueryTemplate, Integer).Load(ViewTemplateId.Value)
        Dim newView As Core.Queries.View = Nothing
        newView = Core.Queries.View.CreateSourceView(template, Name, Description)
        newView.Category = Category
        newView.IsPublic = IsPublic
        SetCustomId(newView)
        newView.Persist()
        ViewId = newView.Id
    End Sub

    ''' <summary>
    ''' The custom id is applied last, so a clash throws after the other fields were already
    ''' assigned to the loaded view.
    ''' </summary>
    Public Sub Save()
        Dim loadedView = PersistableBase(Of Core.Queries.View, Integer).Load(ViewId.Value)
        loadedView.Category = Category
        loadedView.Description = Description
        loadedView.IsPublic = IsPublic
        loadedView.Name = Name
        SetCustomId(loadedView)
    End Sub

    ''' <summary>
    ''' Each id is loaded and updated on its own, so a repeated id simply reassigns the same
    ''' category.
    ''' </summary>
    Public Shared Sub Categorize(views As List(Of Integer), category As String)
        For Each id In views
            PersistableBase(Of Core.Queries.View, Integer).Load(id).Category = category
        Next
    End Sub

    ''' <summary>
    ''' A False result from the view's SetCustomId is reported as a rule violation tied to the
    ''' CustomId property, so the message appears against that field.
    ''' </summary>
    Private Sub SetCustomId(target As Core.Queries.View)
        If Not target.SetCustomId(CustomId, True) Then
            RuleViolationManager.Throw(Of ViewModel, String)(Me, Function(o) o.CustomId, "The Custom ID is already in use by another view.")
        End If
    End Sub

End Class

End Namespace
