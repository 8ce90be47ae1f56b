' Holds one user's working copy of a View's Bounds and Design, identified by a view-state id,
' along with a page index and edit flags derived from them. The shared Load builds an instance and
' fills it from saved transient state when TransientState.Load finds one, otherwise from the View.
' It then cleans both against the query palette and sets the edit flags, in that order. Save,
' Revert and RevertToSource write the state back through TransientState, and Commit also copies it
' onto the View. CreateQuery, the Find methods and Export all work from the palette cached by
' LoadPalette.
Imports System.Text
Imports Sydatra.Logging

Namespace Queries
Public Class ViewState

#Region "Private Fields"

    Private Shared ReadOnly Log As ILog = LogManager.GetLogger(Of ViewState)()

#End Region

#Region "Properties"

    ''' <summary>
    ''' Every load path fills Bounds and Design with clones, so editing them never touches the
    ''' View's own objects until Commit copies them back.
    ''' </summary>
    Public Property Bounds As ViewBounds
    Public Property Design As ViewDesign

    ''' <summary>
    ''' The two CanEdit flags are set only by SetEditFlags.
    ''' </summary>
    Public Property CanEditDocTypeTargets As Boolean
        Private Set(ByVal value As Boolean)
            Me._canEditDocTypeTargets = value
        End Set
        Get
            Return Me._canEditDocTypeTargets
        End Get
    End Property
    Private _canEditDocTypeTargets As Boolean

    Public Property CanEditEntTypeTargets As Boolean
        Private Set(ByVal value As Boolean)
            Me._canEditEntTypeTargets = value
        End Set
        Get
            Return Me._canEditEntTypeTargets
        End Get
    End Property
    Private _canEditEntTypeTargets As Boolean

    ''' <summary>
    ''' Reads this state's own anchor, so it follows unsaved edits, unlike View.HasDocTypeTargets.
    ''' </summary>
    Public Overridable ReadOnly Property HasDocTypeTargets As Boolean
        Get
            Return Me.Bounds.Anchor.DocTypes.Count > 0
        End Get
    End Property

    Public Overridable ReadOnly Property HasEntTypeTargets As Boolean
        Get
            Return Me.Bounds.Anchor.Count > 0
        End Get
    End Property

    ''' <summary>
    ''' The three targeting and expanding capabilities are copied from the palette in Clean.
    ''' </summary>
    Public Property IsDocTypeTargetable As Boolean
        Protected Set(ByVal value As Boolean)
            Me._isDocTypeTargetable = value
        End Set
        Get
            Return Me._isDocTypeTargetable
        End Get
    End Property
    Private _isDocTypeTargetable As Boolean

    Public Property IsEntTypeTargetable As Boolean
        Private Set(ByVal value As Boolean)
            Me._isEntTypeTargetable = value
        End Set
        Get
            Return Me._isEntTypeTargetable
        End Get
    End Property
    Private _isEntTypeTargetable As Boolean

    Public Property IsExpandable As Boolean
        Private Set(ByVal value As Boolean)
            Me._isExpandable = value
        End Set
        Get
            Return Me._isExpandable
        End Get
    End Property
    Private _isExpandable As Boolean

    Public ReadOnly Property IsEditor As Boolean

    ''' <summary>
    ''' Restored from transient state, and reset to 0 whenever the state is reloaded from the View
    ''' or its Source.
    ''' </summary>
    Public Property PageIndex As Integer

    Public ReadOnly Property View As View

    Public ReadOnly Property ViewStateId As String

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Reached only through the shared Load, which fills the instance right after building it.
    ''' </summary>
    Private Sub New(ByVal sourceView As View, ByVal stateID As String, ByVal editor As Boolean)

        Me._View = sourceView
        Me._ViewStateId = stateID
        Me._IsEditor = editor

    End Sub

#End Region

#Region "Query Methods"

    ''' <summary>
    ''' Creates a Query based on the Bounds and Design.
    ''' </summary>
    Public Function CreateQuery(Optional ByVal keywords As String = Nothing) As Query

        ' Create query...
        Dim pal As QueryPalette = Me.LoadPalette()
        ' When the design has no columns, this query is returned as is, with no columns, filters
        ' or ordering.
        Dim result As New Query(pal, True)

        ' Check for default design...
        If Me.Design.Columns.Count = 0 Then Return result

        ' Design columns (column name map for optimization)...
        Dim map As IDictionary(Of String, ViewDesignColumn) = Me.Design.Columns.ToMap()

        ' Design columns (force keys)...
        For Each col As QueryColumn In pal.KeyColumns
            ' Palette key columns are always included, but only when the design does not already
            ' hold a column with that id, so none is added twice.
            If Not map.ContainsKey(col.Id) Then
                result.Columns.Add(col)
            End If
        Next

        ' Design columns...
        For Each col As ViewDesignColumn In Me.Design.Columns
            result.Columns.Add(col.QueryColumn)
        Next

        ' Bounds conditions...
        If Me.Bounds.Condition.HasActiveFilters Then
            ' Filters are added in this order: bounds condition, design condition, active column
            ' filters, then keywords.
            result.Filters.Add(Me.Bounds.Condition.ToFilter(pal))
        End If

        ' Design conditions...
        If Me.Design.Condition.HasActiveFilters Then
            result.Filters.Add(Me.Design.Condition.ToFilter(pal))
        End If

        ' Column Filters...
        For Each filter As ViewFilter In Me.Design.ColumnFilters
            If filter.IsActive Then result.Filters.Add(filter.ToFilter(pal))
        Next

        ' Search keywords...
        If Not String.IsNullOrWhiteSpace(keywords) Then
            ' The map lets the search build on design columns; a Nothing result adds no filter.
            Dim searchFilter As FilterExpression = Me.Bounds.SearchColumns.ToFilter(keywords, map)
            If searchFilter IsNot Nothing Then result.Filters.Add(searchFilter)
        End If

        ' Ordering...
        For Each ord As ViewOrder In Me.Design.OrderBy
            ' An ordering whose column the palette no longer resolves is skipped, not failed.
            Dim col As QueryColumn = pal(ord.Id)
            If col IsNot Nothing Then result.OrderBy.Add(ord.Direction, col)
        Next

        Return result

    End Function

    Public Function Export(ByVal query As Query, ByVal formatted As Boolean, Optional ByVal title As String = Nothing) As IO.MemoryStream

        ' ExporterFactory must be assigned before any export; the formatted flag picks the
        ' exporter it returns.
        If ViewState.ExporterFactory Is Nothing Then
            Throw New InvalidOperationException("ExporterFactory not set!")
        End If

        Dim exporter As IViewExporter = ViewState.ExporterFactory.Invoke(formatted)
        If exporter Is Nothing Then
            Throw New InvalidOperationException("ExporterFactory returned nothing!")
        End If

        Return exporter.Export(Me, query, title)

    End Function

    ''' <summary>
    ''' Loads a palette.
    ''' </summary>
    Public Function LoadPalette() As QueryPalette

        ' With a FormID the palette is loaded once per state and never reloaded. Otherwise it is
        ' cached against the anchor's cache key.
        If Me.View.FormID.HasValue Then
            If _palette Is Nothing Then
                _palette = QueryPalette.Load(Me.View.FormID.Value)
            End If
        Else
            Dim cacheKey As String = Me.Bounds.Anchor.GetCacheKey(True)
            ' The first load (no stored key) never clears. Later, key "A" stored with the anchor
            ' now giving "B" drops the cached palette and reloads it.
            If _cacheKey IsNot Nothing AndAlso _cacheKey <> cacheKey Then
                _palette = Nothing
            End If
            If _palette Is Nothing Then
                _palette = QueryPalette.Load(Me.View.Template.FileName, Me.Bounds.Anchor)
                _cacheKey = cacheKey
            End If
        End If

        Return _palette

    End Function
    Private _palette As QueryPalette
    Private _cacheKey As String

    ''' <summary>
    ''' Commits changes to the View.
    ''' </summary>
    Public Sub Commit()
        ' Commit saves the transient state first. That cleans the columns, so the View receives
        ' cleaned clones. View.Commit only assigns them, and nothing here persists the View
        ' itself.
        If Log.IsDebugEnabled Then
            Log.DebugFormat("Commit ({0})", Me.ViewStateId)
        End If
        Me.SaveTransient()                                  ' Save transient state.
        Me.View.Commit(Me)                                  ' Commit changes.
    End Sub

    Public Sub CommitTo(ByVal view As View)

        ' Unlike Commit, this neither cleans columns nor saves transient state.
        view.Commit(Me)

    End Sub

    ''' <summary>
    ''' Reverts the state to the View.
    ''' </summary>
    Public Sub Revert()
        If Log.IsDebugEnabled Then
            Log.DebugFormat("Revert ({0})", Me.ViewStateId)
        End If
        ' Discards the transient edits by reloading from the View, then saves, so the next Load
        ' finds the reverted state. Clean is not rerun, so the targetable flags keep their earlier
        ' values.
        Me.LoadView()
        Me.SetEditFlags()
        Me.SaveTransient()
    End Sub

    ''' <summary>
    ''' Reverts the state to the Source View.
    ''' </summary>
    Public Sub RevertToSource()
        If Log.IsDebugEnabled Then
            Log.DebugFormat("RevertToSource ({0})", Me.ViewStateId)
        End If
        ' Takes the Source's bounds and design unmerged, dropping any the View added to them.
        Me.LoadViewSource()
        Me.SetEditFlags()
        Me.SaveTransient()
    End Sub

    ''' <summary>
    ''' Saves the state.
    ''' </summary>
    Public Sub Save()
        If Log.IsDebugEnabled Then
            Log.DebugFormat("Save ({0})", Me.ViewStateId)
        End If
        Me.SaveTransient()
    End Sub

#End Region

#Region "Search Methods"

    ''' <summary>
    ''' Finds columns for the Bounds condition.
    ''' </summary>
    Public Function FindBoundsColumns(ByVal keywords As String, ByVal depth As Integer, ByVal exclude As ISet(Of String), ByVal orderBy As IList(Of ColumnSearch.OrderBy), ByVal pageIndex As Integer) As ColumnSearch.Results

        ' Bounds column search covers all visible palette columns and passes neither the bounds
        ' column set nor custom names.
        Return ColumnSearch.Search(Me.LoadPalette().VisibleColumns, keywords, depth, Nothing, exclude, Nothing, orderBy, pageIndex, Nothing)

    End Function

    ''' <summary>
    ''' Finds filters for the Bounds column filters.
    ''' </summary>
    Public Function FindBoundsFilters(ByVal keywords As String, ByVal depth As Integer, ByVal orderBy As IList(Of ColumnSearch.OrderBy), ByVal pageIndex As Integer) As ColumnSearch.Results

        Return ColumnSearch.Search(Me.LoadPalette().FilterableColumns, keywords, depth, Nothing, Nothing, Me.Bounds.Columns.GetCustomNames(), orderBy, pageIndex, Nothing)

    End Function

    ''' <summary>
    ''' Finds columns for the Design condition.
    ''' </summary>
    Public Function FindDesignColumns(ByVal keywords As String, ByVal depth As Integer, ByVal exclude As ISet(Of String), ByVal orderBy As IList(Of ColumnSearch.OrderBy), ByVal pageIndex As Integer) As ColumnSearch.Results

        ' Design searches pass the bounds columns as a set and the combined custom names from
        ' GetCustomNames.
        Return ColumnSearch.Search(Me.LoadPalette().VisibleColumns, keywords, depth, Me.Bounds.Columns.ToSet(), exclude, Me.GetCustomNames(), orderBy, pageIndex, Nothing)

    End Function

    ''' <summary>
    ''' Finds filters for the Design column filters.
    ''' </summary>
    Public Function FindDesignFilters(ByVal keywords As String, ByVal depth As Integer, ByVal orderBy As IList(Of ColumnSearch.OrderBy), ByVal pageIndex As Integer) As ColumnSearch.Results

        Return ColumnSearch.Search(Me.LoadPalette().FilterableColumns, keywords, depth, Me.Bounds.Columns.ToSet(), Nothing, Me.GetCustomNames(), orderBy, pageIndex, Nothing)

    End Function

    ''' <summary>
    ''' Finds columns for the Search keywords.
    ''' </summary>
    Public Function FindSearchColumns(ByVal keywords As String, ByVal depth As Integer, ByVal exclude As ISet(Of String), ByVal orderBy As IList(Of ColumnSearch.OrderBy), ByVal pageIndex As Integer) As ColumnSearch.Results

        ' Keyword search columns are drawn only from the palette's filterable string columns.
        Return ColumnSearch.Search(Me.LoadPalette().FilterableStringColumns, keywords, depth, Me.Bounds.Columns.ToSet(), exclude, Me.Bounds.Columns.GetCustomNames(), orderBy, pageIndex, Nothing)

    End Function

#End Region

#Region "Other Methods"

    ''' <summary>
    ''' Determines whether the design includes a string column with a search rule assigned.
    ''' </summary>
    Public Function HasSearchableColumns() As Boolean

        ' Any bounds search column is enough; otherwise one searchable design column is needed.
        If Me.Bounds.SearchColumns.Count > 0 Then Return True

        For Each col As ViewDesignColumn In Me.Design.Columns
            If col.QueryColumn.IsSearchable Then Return True
        Next

        Return False

    End Function

    ''' <summary>
    ''' Summarizes the specified view state as a string.
    ''' </summary>
    Public Function ToSummary(ByVal settings As ViewFilter.SummarySettings) As String

        Dim buffer As New StringBuilder
        Dim flag As Boolean = False
        ' The separator is ConditionFormat applied to "AND", padded with a space on each side.
        Dim sep As String = String.Format(" {0} ", String.Format(settings.ConditionFormat, LogicalOperator.AND.ToString()))

        ' 1) Column filters...
        If settings.IncludeColumnFilters Then
            For Each filter As ViewFilter In Me.Design.ColumnFilters
                If filter.IsActive Then
                    ' The flag marks that a part was written, so separators fall only between
                    ' parts. For example, two active column filters and a design condition give
                    ' "f1 sep f2 sep design".
                    If flag Then
                        buffer.Append(sep)
                    Else
                        flag = True
                    End If
                    buffer.Append(filter.ToSummary(settings))
                End If
            Next
        End If

        ' 2) Design conditions...
        If settings.IncludeDesign AndAlso Me.Design.Condition.HasActiveFilters Then
            If flag Then
                buffer.Append(sep)
            Else
                flag = True
            End If
            buffer.Append(Me.Design.Condition.ToSummary(settings))
        End If

        ' 3) Bounds conditions...
        If settings.IncludeBounds AndAlso Me.Bounds.Condition.HasActiveFilters Then
            If flag Then
                buffer.Append(sep)
            Else
                flag = True
            End If
            buffer.Append(Me.Bounds.Condition.ToSummary(settings))
        End If

        Return buffer.ToString()

    End Function

#End Region

#Region "Internal Methods"

    ''' <summary>
    ''' Gets the custom names in the Bounds and Design.
    ''' </summary>
    Friend Function GetCustomNames() As IDictionary(Of String, String)

        ' Passes the bounds columns' custom names to the design columns' GetCustomNames, so the
        ' result covers both.
        Return Me.Design.Columns.GetCustomNames(Me.Bounds.Columns.GetCustomNames())

    End Function

    Friend Shared Function Load(ByVal sourceView As View, ByVal stateID As String, ByVal editor As Boolean) As ViewState

        If Log.IsDebugEnabled Then
            Log.DebugFormat("Load ({0})", stateID)
        End If
        Dim state As New ViewState(sourceView, stateID, editor)
        state.Load()
        Return state

    End Function

#End Region

#Region "Load Methods"

    ''' <summary>
    ''' Cleans the View state.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Clean()

        ' Bounds (Anchor)...
        Me.Bounds.Anchor.Clean(Me.View.Template.IsFileBased)

        ' Palette...
        Dim pal As QueryPalette = Me.LoadPalette()

        ' Bounds...
        Me.Bounds.Clean(pal)

        ' Design...
        Me.Design.Clean(pal, Me.Bounds.Columns.ToMap())

        ' Defaults...
        Me.IsDocTypeTargetable = pal.IsDocTypeTargetable
        ' These palette values feed SetEditFlags, so Clean must run before it.
        Me.IsEntTypeTargetable = pal.IsEntTypeTargetable
        Me.IsExpandable = pal.IsExpandable

    End Sub

    ''' <summary>
    ''' Cleans the columns associated with the View (excluding anchors), prior to save.
    ''' </summary>
    Private Sub CleanColumns()

        ' Cleans columns only; the anchor is left untouched, and the palette comes from the
        ' current anchor.
        Dim pal As QueryPalette = Me.LoadPalette()

        ' Bounds are cleaned first because the design clean uses the bounds column map.
        Me.Bounds.Columns.Clean(pal)            ' Bounds columns.
        Me.Design.Columns.Clean(pal, Me.Bounds.Columns.ToMap())         ' Design columns.

    End Sub

    Private Sub Load()

        ' Nothing means no saved transient state, so the View itself is loaded.
        Dim trans As TransientState = TransientState.Load(Me)

        If trans IsNot Nothing Then Me.LoadTransient(trans) Else Me.LoadView()
        Me.Clean()
        Me.SetEditFlags()

    End Sub
    ''' <summary>
    ''' True when the targets come from bounds this user cannot change; read by SetEditFlags.
    ''' </summary>
    Private HasFixedDocTypeTargets As Boolean
    Private HasFixedEntTypeTargets As Boolean

    Private Sub LoadTransient(ByVal trans As TransientState)

        ' A derived view combines its Source's bounds with the transient ones, and the Source
        ' fixes the targets. An editor or the owner of a sourceless view gets the transient bounds
        ' unchanged and nothing fixed. Anyone else gets the View's bounds combined with the
        ' transient ones, and the View's targets are fixed.
        If Me.View.Source IsNot Nothing Then
            Me.Bounds = Me.View.Source.Bounds.Clone(trans.Bounds)
            Me.HasFixedDocTypeTargets = Me.View.Source.HasDocTypeTargets
            Me.HasFixedEntTypeTargets = Me.View.Source.HasEntTypeTargets
        ElseIf Me.IsEditor OrElse Me.View.IsOwner Then
            Me.Bounds = trans.Bounds.Clone()
            Me.HasFixedDocTypeTargets = False
            Me.HasFixedEntTypeTargets = False
        Else
            Me.Bounds = Me.View.Bounds.Clone(trans.Bounds)
            Me.HasFixedDocTypeTargets = Me.View.HasDocTypeTargets
            Me.HasFixedEntTypeTargets = Me.View.HasEntTypeTargets
        End If
        ' The design comes wholly from the transient state in every case.
        Me.Design = trans.Design.Clone()
        Me.PageIndex = trans.PageIndex

    End Sub

    Private Sub LoadView()

        ' Unlike LoadTransient, a sourceless view never has fixed targets here, even for a
        ' non-editor. For example, a System view with doc-type targets gives
        ' HasFixedDocTypeTargets False here, but True from LoadTransient for a non-owner
        ' non-editor.
        If Me.View.Source IsNot Nothing Then
            Me.Bounds = Me.View.Source.Bounds.Clone(Me.View.Bounds)
            Me.HasFixedDocTypeTargets = Me.View.Source.HasDocTypeTargets
            Me.HasFixedEntTypeTargets = Me.View.Source.HasEntTypeTargets
        Else
            Me.Bounds = Me.View.Bounds.Clone()
            Me.HasFixedDocTypeTargets = False
            Me.HasFixedEntTypeTargets = False
        End If
        Me.Design = Me.View.Design.Clone()
        Me.PageIndex = 0

    End Sub

    Private Sub LoadViewSource()

        If Me.View.Source IsNot Nothing Then
            Me.Bounds = Me.View.Source.Bounds.Clone()
            Me.Design = Me.View.Source.Design.Clone()
            Me.HasFixedDocTypeTargets = Me.View.Source.HasDocTypeTargets
            Me.HasFixedEntTypeTargets = Me.View.Source.HasEntTypeTargets
        Else
            Me.Bounds = Me.View.Bounds.Clone()
            Me.Design = Me.View.Design.Clone()
            Me.HasFixedDocTypeTargets = False
            Me.HasFixedEntTypeTargets = False
        End If
        Me.PageIndex = 0

    End Sub

    ''' <summary>
    ''' Saves the View's transient representation.
    ''' </summary>
    Private Sub SaveTransient()

        ' Columns are cleaned against the current palette before storing, so the saved state never
        ' refers to columns the palette lacks.
        Me.CleanColumns()
        TransientState.Save(Me)

    End Sub

    ''' <summary>
    ''' Sets the edit flags based on the view type, targeting capabilities, fixed targets, and user role.
    ''' </summary>
    Private Sub SetEditFlags()

        ' BuiltIn views follow the palette; Management views allow no target edits; System and
        ' Source views follow the palette for editors, and for others allow only targets that
        ' aren't fixed; User views always follow that non-editor rule. For example, a User view
        ' whose Source has doc-type targets gets CanEditDocTypeTargets False even when the palette
        ' allows it.
        Select Case Me.View.Type
            Case ViewType.BuiltIn
                Me.CanEditDocTypeTargets = Me.IsDocTypeTargetable
                Me.CanEditEntTypeTargets = Me.IsEntTypeTargetable
            Case ViewType.Management
                Me.CanEditDocTypeTargets = False
                Me.CanEditEntTypeTargets = False
            Case ViewType.System, ViewType.Source
                If Me.IsEditor Then
                    Me.CanEditDocTypeTargets = Me.IsDocTypeTargetable
                    Me.CanEditEntTypeTargets = Me.IsEntTypeTargetable
                Else
                    Me.CanEditDocTypeTargets = Me.IsDocTypeTargetable AndAlso Not Me.HasFixedDocTypeTargets
                    Me.CanEditEntTypeTargets = Me.IsEntTypeTargetable AndAlso Not Me.HasFixedEntTypeTargets
                End If
            Case ViewType.User
                Me.CanEditDocTypeTargets = Me.IsDocTypeTargetable AndAlso Not Me.HasFixedDocTypeTargets
                Me.CanEditEntTypeTargets = Me.IsEntTypeTargetable AndAlso Not Me.HasFixedEntTypeTargets
            ' Any other view type cannot be loaded into a state.
            Case Else
                Throw New InvalidOperationException()
        End Select

    End Sub

#End Region

#Region "Shared Fields"

    ''' <summary>
    ''' Field MUST be set to a method which provides for the export of a View.
    ''' </summary>
    Public Shared ExporterFactory As Func(Of Boolean, IViewExporter)

#End Region

End Class
End Namespace
