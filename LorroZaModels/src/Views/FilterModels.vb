' Decides which view menu commands are available and builds the filter editors shown for a view's
' columns. ViewMenu starts from a fixed flag set for each Configurations value, then clears flags
' based on the ViewState's permissions and on the view's source, type and ownership; callers test
' single items or whole groups. FilterEditorFactory looks a column up in the view state's palette
' and instantiates the editor class named by its FilterClass, passing either an existing
' FilterModel or a bare column id. The subclasses load their extra data only after FilterEditor's
' constructor has set Filter, so the lazily loaded QueryColumn resolves against the right id.
Imports LorroZa.Core.Queries
Imports System.Collections.Generic
Imports System.Linq
Imports Sydatra.Client.Environment

Namespace Views
    Public Class ViewMenu
        ''' <summary>
        ''' Leaves MenuItems at zero and the view state unset, so every item reports disabled and no
        ''' Configure method can run.
        ''' </summary>
        Public Sub New()
        End Sub
        ''' <summary>
        ''' The view state is stored first because the Configure methods read it through
        ''' ExcludeAnchor and ViewState.View.
        ''' </summary>
        Public Sub New(viewState As ViewState, configuration As Configurations)
            _viewState = viewState
            Configure(configuration)
        End Sub

        ''' <summary>
        ''' Each group is the union of its items' flags; IsGroupEnabled treats a group as on when
        ''' any one of its items is enabled.
        ''' </summary>
        Public Enum Groups
            View = Items.[New] Or Items.Save Or Items.SaveAs Or Items.SetAnchor Or Items.Refresh Or Items.Reset Or Items.Properties Or Items.Undo
            Columns = Items.EditColumns Or Items.ColumnBounds
            Filters = Items.EditFilters Or Items.FilterBounds
            Export = Items.FormattedExport Or Items.DataOnlyExport
            Bounds = Items.ColumnBounds Or Items.FilterBounds
        End Enum

        ''' <summary>
        ''' Items flags.
        ''' </summary>
        <Flags>
        Public Enum Items
            ''' <summary>
            ''' Each item is a distinct single bit, so any set of items combines with Or and is
            ''' tested with And.
            ''' </summary>
            [New] = &H1
            Save = &H2
            SaveAs = &H4
            SetAnchor = &H8
            Refresh = &H10
            Reset = &H20
            Properties = &H40
            EditColumns = &H80
            ColumnBounds = &H200
            EditFilters = &H400
            FilterBounds = &H4000
            FormattedExport = &H8000
            DataOnlyExport = &H10000
            Share = &H40000
            Undo = &H80000
        End Enum

        ''' <summary>
        ''' Each value equals the starting flag set its Configure method assigns. ManagementView has
        ''' the same value as BrowserListView, so Configure handles ManagementView through the
        ''' BrowserListView case.
        ''' </summary>
        Public Enum Configurations
            PublisherView = Items.Save Or Items.SaveAs Or Items.SetAnchor Or Items.Refresh Or Items.Properties Or Items.EditColumns Or Items.ColumnBounds _
                Or Items.EditFilters Or Items.FilterBounds Or Items.FormattedExport Or Items.DataOnlyExport Or Items.Undo
            ViewEditor = Items.SetAnchor Or Items.Refresh Or Items.EditColumns Or Items.ColumnBounds Or Items.EditFilters Or Items.FilterBounds Or Items.Undo
            PublisherListView = Items.[New] Or Items.Refresh Or Items.EditColumns Or Items.EditFilters Or Items.FormattedExport Or Items.DataOnlyExport Or Items.Undo
            BrowserView = Items.Save Or Items.SaveAs Or Items.SetAnchor Or Items.Refresh Or Items.Reset Or Items.Properties Or Items.EditColumns Or Items.EditFilters Or
                Items.FormattedExport Or Items.DataOnlyExport Or Items.Share Or Items.Undo
            BrowserListView = Items.Refresh Or Items.EditColumns Or Items.EditFilters Or Items.FormattedExport Or Items.DataOnlyExport Or Items.Undo
            BuiltInView = Items.Save Or Items.SetAnchor Or Items.Refresh Or Items.EditColumns Or Items.ColumnBounds Or Items.EditFilters Or Items.FilterBounds Or Items.FormattedExport Or Items.DataOnlyExport Or Items.Undo
            ManagementView = Items.Refresh Or Items.EditColumns Or Items.EditFilters Or Items.FormattedExport Or Items.DataOnlyExport Or Items.Undo
            Basic = Items.EditColumns Or Items.SetAnchor Or Items.Refresh Or Items.EditFilters Or Items.FormattedExport Or Items.DataOnlyExport Or Items.Undo
        End Enum

        Private _viewState As ViewState
        Private _menuItems As Items
        Public Property MenuItems As Items
            Get
                Return _menuItems
            End Get
            Private Set(value As Items)
                _menuItems = value
            End Set
        End Property

        Private ReadOnly Property ViewState As ViewState
            Get
                Return _viewState
            End Get
        End Property

        ''' <summary>
        ''' True only when the view state allows neither CanEditEntTypeTargets nor
        ''' CanEditDocTypeTargets; the configurations that include SetAnchor then drop it.
        ''' </summary>
        Private ReadOnly Property ExcludeAnchor As Boolean
            Get
                Return Not ViewState.CanEditEntTypeTargets AndAlso Not ViewState.CanEditDocTypeTargets
            End Get
        End Property

        ''' <summary>
        ''' Given a combination of items, this returns True when any one of them is enabled, not
        ''' only when all are.
        ''' </summary>
        Public Function IsEnabled(menuItem As Items) As Boolean
            Return (Me.MenuItems And menuItem) <> 0
        End Function

        ''' <summary>
        ''' Example: with the BrowserListView items, Columns is enabled through EditColumns, while
        ''' Bounds is not because neither ColumnBounds nor FilterBounds is set.
        ''' </summary>
        Public Function IsGroupEnabled(menuGroup As Groups) As Boolean
            Return (CInt(menuGroup) And CInt(Me.MenuItems)) <> 0
        End Function

        ''' <summary>
        ''' A value matching no case leaves MenuItems at zero, and a new configuration whose value
        ''' equals an existing one is handled by that existing case.
        ''' </summary>
        Private Sub Configure(configuration As Configurations)
            Select Case configuration
                Case ViewMenu.Configurations.ViewEditor
                    Me.ConfigureViewEditor()
                Case ViewMenu.Configurations.BrowserListView
                    Me.ConfigureBrowserListView()
                Case ViewMenu.Configurations.PublisherListView
                    Me.ConfigurePublisherListView()
                Case ViewMenu.Configurations.Basic
                    Me.ConfigureBasicView()
                Case ViewMenu.Configurations.BuiltInView
                    Me.ConfigureBuiltInsView()
                Case ViewMenu.Configurations.PublisherView
                    Me.ConfigurePublisherView()
                Case ViewMenu.Configurations.BrowserView
                    Me.ConfigureBrowserView()
            End Select

        End Sub
        Private Sub ConfigureBasicView()
            Me.MenuItems = Items.SetAnchor Or Items.Refresh Or Items.EditColumns Or Items.EditFilters Or Items.FormattedExport Or Items.DataOnlyExport Or Items.Undo
            ' And Not clears only the SetAnchor bit and keeps the rest.
            If ExcludeAnchor Then Me.MenuItems = Me.MenuItems And Not Items.SetAnchor
        End Sub

        Private Sub ConfigureBrowserView()
            Me.MenuItems = Items.Save Or Items.SaveAs Or Items.SetAnchor Or Items.Refresh Or Items.Reset Or Items.Properties Or Items.EditColumns Or Items.EditFilters Or
                Items.FormattedExport Or Items.DataOnlyExport Or Items.Share Or Items.Undo
            ' Each check here only clears bits, so their order does not matter: SetAnchor goes
            ' when anchors are excluded, and Reset goes when the view has no Source.
            If ExcludeAnchor Then Me.MenuItems = Me.MenuItems And Not Items.SetAnchor
            If ViewState.View.Source Is Nothing Then Me.MenuItems = Me.MenuItems And Not Items.Reset
            ' Save, Properties and Share stay only for a user-type view that the current user
            ' owns; SaveAs stays in either case.
            If ViewState.View.Type <> ViewType.User OrElse Not ViewState.View.IsOwner Then Me.MenuItems = Me.MenuItems And Not (Items.Save Or Items.Properties Or Items.Share)
        End Sub


        Private Sub ConfigureBrowserListView()
            ' No anchor check is needed because this set never includes SetAnchor; the same holds
            ' for the publisher list view.
            Me.MenuItems = Items.Refresh Or Items.EditColumns Or Items.EditFilters Or Items.FormattedExport Or Items.DataOnlyExport Or Items.Undo
        End Sub

        Private Sub ConfigureBuiltInsView()
            Me.MenuItems = Items.Save Or Items.SetAnchor Or Items.Refresh Or Items.EditColumns Or Items.ColumnBounds Or Items.EditFilters Or Items.FilterBounds Or
                Items.FormattedExport Or Items.DataOnlyExport Or Items.Undo
            If ExcludeAnchor Then Me.MenuItems = Me.MenuItems And Not Items.SetAnchor
        End Sub

        Private Sub ConfigurePublisherListView()
            Me.MenuItems = Items.[New] Or Items.Refresh Or Items.EditColumns Or Items.EditFilters Or Items.FormattedExport Or Items.DataOnlyExport Or Items.Undo
        End Sub

        Private Sub ConfigurePublisherView()
            Me.MenuItems = Items.Save Or Items.SaveAs Or Items.SetAnchor Or Items.Refresh Or Items.Properties Or Items.EditColumns Or Items.ColumnBounds Or Items.EditFilters Or Items.FilterBounds Or
                Items.FormattedExport Or Items.DataOnlyExport Or Items.Undo
            If ExcludeAnchor Then Me.MenuItems = Me.MenuItems And Not Items.SetAnchor
        End Sub


        Private Sub ConfigureManagementView()
            Me.MenuItems = Items.Refresh Or Items.EditColumns Or Items.EditFilters Or Items.FormattedExport Or Items.DataOnlyExport Or Items.Undo
        End Sub

        Private Sub ConfigureViewEditor()
            Me.MenuItems = Items.SetAnchor Or Items.Refresh Or Items.EditColumns Or Items.ColumnBounds Or Items.EditFilters Or Items.FilterBounds Or Items.Undo
            If ExcludeAnchor Then Me.MenuItems = Me.MenuItems And Not Items.SetAnchor
        End Sub

    End Class


    Public Class FilterEditorFactory
        Public Sub New()

        End Sub
        ''' <summary>
        ''' The column must exist in the palette, and its FilterClass must name a type with a
        ''' (ViewState, FilterModel) constructor. The model must be non-null because its id is read
        ''' here, even though FilterEditor itself accepts a null model.
        ''' </summary>
        Public Shared Function GetEditor(state As ViewState, model As FilterModel) As FilterEditor
            Dim queryColumn = state.LoadPalette().Column(model.id)
            Return DirectCast(Activator.CreateInstance(ClientEnvironment.Assemblies.GetType(queryColumn.FilterClass, False), state, model), FilterEditor)

        End Function
        ''' <summary>
        ''' Same lookup, but the editor's constructor that takes a column id is chosen, so every
        ''' editor class needs both constructor forms.
        ''' </summary>
        Public Shared Function GetEditor(state As ViewState, columnId As String) As FilterEditor
            Dim queryColumn = state.LoadPalette().Column(columnId)
            Return DirectCast(Activator.CreateInstance(ClientEnvironment.Assemblies.GetType(queryColumn.FilterClass, False), state, columnId), FilterEditor)

        End Function
    End Class

    Public Class FilterEditorList
        Inherits FilterEditor

        ''' <summary>
        ''' Starts empty and is replaced by LoadListData when the filter already has a value.
        ''' </summary>
        Public ReadOnly Property Values As New List(Of String)()
        Public ReadOnly Property PossibleValues As IList(Of KeyValuePair(Of String, String))
        Public Sub New(viewState As ViewState, columnId As String)
            MyBase.New(viewState, columnId)
            Me.LoadListData()
        End Sub
        Public Sub New(viewState As ViewState, filterModel As FilterModel)
            MyBase.New(viewState, filterModel)
            Me.LoadListData()
        End Sub

        ''' <summary>
        ''' Runs after the base constructor so that Filter and QueryColumn reflect the given column.
        ''' The stored value is split on commas without trimming or dropping blanks, so "A, B,,C"
        ''' gives "A", " B", "" and "C".
        ''' </summary>
        Private Sub LoadListData()
            If Not String.IsNullOrEmpty(Me.Filter.value) Then
                _values = New List(Of String)(Me.Filter.value.Split(Convert.ToChar(",")))
            End If
            _possibleValues = New List(Of KeyValuePair(Of String, String))()

            ' Each list value becomes a pair of its Name and Value, kept in the column's order.
            For Each item In Me.QueryColumn.GetListValues()
                Me._possibleValues.Add(New KeyValuePair(Of String, String)(item.Name, item.Value))
            Next
        End Sub
    End Class

    Public Class FilterEditorDate
        Inherits FilterEditor


        Public ReadOnly Property IsSlidingScale As Boolean = False

        Public Sub New(viewState As ViewState, columnId As String)
            MyBase.New(viewState, columnId)
            Me.LoadDateData()
        End Sub
        Public Sub New(viewState As ViewState, filterModel As FilterModel)
            MyBase.New(viewState, filterModel)
            Me.LoadDateData()
        End Sub

        ''' <summary>
        ''' Only a whole number parses, so "7" marks a sliding scale while "1.5", text or a number
        ''' beyond Integer's range do not; the parsed number itself is discarded.
        ''' </summary>
        Private Sub LoadDateData()
            _IsSlidingScale = (Not String.IsNullOrEmpty(Me.Filter.value) AndAlso Integer.TryParse(Me.Filter.value, 0))
        End Sub
    End Class

    ''' <summary>
    ''' Adds no data of its own beyond FilterEditor's name, data type and operators.
    ''' </summary>
    Public Class FilterEditorBasic
        Inherits FilterEditor


        Public Sub New(viewState As ViewState, columnId As String)
            MyBase.New(viewState, columnId)
        End Sub

        Public Sub New(viewState As ViewState, filterModel As FilterModel)
            MyBase.New(viewState, filterModel)
        End Sub

    End Class

    Public MustInherit Class FilterEditor


        ''' <summary>
        ''' Starts as an empty model so the column-id constructor can set its id. The FilterModel
        ''' constructor replaces it unless given Nothing, in which case the id stays unset.
        ''' </summary>
        Public Property Filter As New FilterModel()
        Public ReadOnly Property Name As String
            Get
                Return Me.GetName()
            End Get
        End Property
        ''' <summary>
        ''' Reading this loads QueryColumn, so it needs a view state and a column id found in the
        ''' palette.
        ''' </summary>
        Public ReadOnly Property DataType As String
            Get
                Return Me.QueryColumn.ColumnType.Name
            End Get
        End Property
        Private _viewState As ViewState
        ''' <summary>
        ''' Resolved from the palette by Filter.id on first use and cached. A lookup that returns
        ''' Nothing is retried on the next access, and replacing Filter later does not refresh a
        ''' column already cached.
        ''' </summary>
        Protected ReadOnly Property QueryColumn As QueryColumn
            Get
                If _queryColumn Is Nothing Then
                    _queryColumn = ViewState.LoadPalette().Column(Me.Filter.id)
                End If
                Return _queryColumn
            End Get
        End Property

        Protected ReadOnly Property ViewState As ViewState
            Get
                Return Me._viewState
            End Get
        End Property
        Private _queryColumn As QueryColumn
        ''' <summary>
        ''' Expands the column's Operators value through OperatorInfo.GetOperators into pairs of
        ''' operator id and display name. The Select is deferred, so the pairs are built anew on
        ''' each enumeration.
        ''' </summary>
        Public Function Operators() As IEnumerable(Of KeyValuePair(Of FilterOperator, String))
            Return OperatorInfo.GetOperators(Me.QueryColumn.Operators).Select(Of KeyValuePair(Of FilterOperator, String))(Function(op) New KeyValuePair(Of FilterOperator, String)(op.Id, op.Name))
        End Function
        Public Sub New(viewState As ViewState, columnId As String)
            Me._viewState = viewState
            Me.Filter.id = columnId
        End Sub
        Public Sub New(viewState As ViewState, filterModel As FilterModel)
            Me._viewState = viewState
            If Not filterModel Is Nothing Then
                Me.Filter = filterModel
            End If
        End Sub

        ''' <summary>
        ''' The first name that is not Nothing wins, in this order: the view design's column, the
        ''' bounds column, the palette column, and finally Filter.name, which may itself be Nothing.
        ''' Example: a column absent from the design but present in the bounds takes the bounds
        ''' name.
        ''' </summary>
        Private Function GetName() As String
            Dim name As String = Nothing
            Dim columnId = Me.Filter.id
            If Not Me.ViewState Is Nothing Then
                If name Is Nothing AndAlso Not Me.ViewState.Design.Columns.Column(columnId) Is Nothing Then
                    name = Me.ViewState.Design.Columns.Column(columnId).Name
                End If
                If name Is Nothing AndAlso Not Me.ViewState.Bounds.Columns.Column(columnId) Is Nothing Then
                    name = Me.ViewState.Bounds.Columns.Column(columnId).Name
                End If
                If name Is Nothing AndAlso Not Me.QueryColumn Is Nothing Then
                    name = Me.QueryColumn.Name
                End If
            Else
                ' Without a view state no lookup is possible, so the filter's own name is used,
                ' with Nothing turned into an empty string.
                name = If(Me.Filter.name, String.Empty)
            End If
            Return If(name, Me.Filter.name)
        End Function

    End Class

End Namespace
