' Holds the column lists and factors of a view, where every column is a reference by string id
' that is later linked to a QueryColumn taken from a QueryPalette. The base collection looks ids
' up by linear search, and its Add ignores an id that is already present. ViewBounds holds the
' outer limits (anchor, columns, condition, keyword-search columns) and ViewDesign holds what is
' shown (columns, per-column filters, condition, ordering). Linking happens in Clean: bounds
' columns are checked against the palette first, and their id map then drives the other bounds
' parts and ViewDesign.Clean. Each design part is linked to a bounds column when bounds exist, or
' else straight to the palette. Links are not data members, so a deserialized view needs Clean
' before columns have names or widths from the palette.
Imports System.Runtime.Serialization

Namespace Queries
  ''' <summary>
  ''' Represents a column reference.
  ''' </summary>
  <DataContract>
  Public MustInherit Class QueryColumnRef
    ''' <summary>
    ''' Key used by every collection lookup; set once by a constructor because the setter is
    ''' protected.
    ''' </summary>
    Private _id As String
    <DataMember> _
    Public Property Id As String
      Get
        Return _id
      End Get
      Protected Set(ByVal value As String)
        _id = value
      End Set
    End Property

    ''' <summary>
    ''' Link to the palette column, set only by Clean methods or copy constructors; it is not
    ''' serialized, so it stays Nothing after deserialization until Clean runs.
    ''' </summary>
    Private _col As QueryColumn

    ''' <summary>
    ''' The base name cannot be set, and the setter throws; ViewColumn overrides it to allow custom
    ''' names.
    ''' </summary>
    Public Overridable Property Name As String
      Get
        Return DefaultName
      End Get
      Set(ByVal value As String)
        Throw New NotSupportedException()
      End Set
    End Property

    Public Overridable ReadOnly Property DefaultName As String
      Get
        ' Nothing while the reference is unlinked or its id is unknown to the palette.
        If (Me.QueryColumn IsNot Nothing) Then Return Me.QueryColumn.Name
        Return Nothing
      End Get
    End Property

    Public Property QueryColumn As QueryColumn
      Get
        Return _col
      End Get
      Friend Set(ByVal value As QueryColumn)
        _col = value
      End Set
    End Property

    Protected Sub New(ByVal id As String)
      ' A blank or whitespace id is rejected too, though the exception type says null.
      If (String.IsNullOrWhiteSpace(id)) Then Throw New ArgumentNullException("id")
      Me.Id = id
    End Sub

    Protected Sub New(ByVal that As QueryColumnRef)
      Id = that.Id
      ' Copies share the same QueryColumn object; the palette column is not duplicated.
      QueryColumn = that.QueryColumn
    End Sub
  End Class

  ''' <summary>
  ''' Represents a collection of Query Columns.
  ''' </summary>
  <DataContract>
  Public MustInherit Class QueryColumnRefCollection(Of T As QueryColumnRef)
    Implements IEnumerable(Of T)

    ''' <summary>
    ''' Order of this list is the column order seen by callers; it is serialized through the Items
    ''' property.
    ''' </summary>
    Private _items As New List(Of T)

    Default Public ReadOnly Property Column(ByVal colId As String) As T
      Get
        Dim index As Integer
        index = IndexOf(colId)
        ' An unknown id gives Nothing rather than an exception.
        If (index < 0) Then Return Nothing
        Return Me.Items(index)
      End Get
    End Property

    Public ReadOnly Property Count As Integer
      Get
        Return Me.Items.Count
      End Get
    End Property

    <DataMember> _
    Protected Property Items As List(Of T)
      Get
        Return _items
      End Get
      Private Set(ByVal value As List(Of T))
        _items = value
      End Set
    End Property

    Protected Sub New()
    End Sub

    ''' <summary>
    ''' Adds a column reference to the collection.
    ''' </summary>
    Public Sub Add(ByVal item As T)
      ' A duplicate id is ignored silently, so the first reference added for an id wins.
      If (Me.Contains(item.Id)) Then Exit Sub
      Items.Add(item)
    End Sub

    ''' <summary>
    ''' Removes all references from the collection.
    ''' </summary>
    Public Sub Clear()
      Items.Clear()
    End Sub

    ''' <summary>
    ''' Returns whether a column reference is in the collection.
    ''' </summary>
    Public Function Contains(ByVal colId As String) As Boolean
      Return IndexOf(colId) >= 0
    End Function

    ''' <summary>
    ''' Returns the index of a column reference in the collection; otherwise, -1.
    ''' </summary>
    Public Function IndexOf(ByVal colId As String) As Integer
      For i As Integer = 0 To Items.Count - 1
        ' String.Equals is ordinal and case-sensitive, so "Amount" and "amount" are different
        ' columns; a Nothing colId never matches and gives -1.
        If (Items(i).Id.Equals(colId)) Then Return i
      Next
      Return -1
    End Function

    ''' <summary>
    ''' Removes the column reference from the collection.
    ''' </summary>
    ''' <returns>True if the column exists and is removed; Otherwise, false.</returns>
    Public Overridable Function Remove(ByVal colId As String) As Boolean
      Dim index As Integer
      index = IndexOf(colId)
      If (index < 0) Then Return False
      ' Later items shift down one index.
      Items.RemoveAt(index)
      Return True
    End Function

#Region "IEnumerable"
    Public Overridable Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
      Return CType(Items.GetEnumerator, IEnumerator(Of T))
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
      Return GetEnumerator()
    End Function
#End Region

    ''' <summary>
    ''' Returns a hash map of the collection
    ''' </summary>
    Friend Function ToMap() As IDictionary(Of String, T)
      Dim map As Dictionary(Of String, T)
      map = New Dictionary(Of String, T)()
      For Each item In Me.Items
        ' Indexer assignment means a repeated id would overwrite, not throw.
        map(item.Id) = item
      Next
      Return map
    End Function

    ''' <summary>
    ''' Returns the unique set of included columns.
    ''' </summary>
    Friend Function ToSet() As ISet(Of String)
      Dim [set] As HashSet(Of String)
      [set] = New HashSet(Of String)()
      For Each item In Me.Items
        [set].Add(item.Id)
      Next
      Return [set]
    End Function
  End Class

  ''' <summary>
  ''' Represents a column of a view.
  ''' </summary>
  <DataContract>
  Public MustInherit Class ViewColumn
    Inherits QueryColumnRef

    Public Overrides Property Name As String
      Get
        ' A custom name wins; otherwise the palette-derived default shows through.
        If (HasCustomName) Then Return CustomName
        Return DefaultName
      End Get
      Set(ByVal value As String)
        ' Assigning a blank or Nothing name clears the customization, so the column returns to its
        ' default name.
        If (String.IsNullOrWhiteSpace(value)) Then
          CustomName = Nothing
        Else
          CustomName = value
        End If
      End Set
    End Property

    Public ReadOnly Property HasCustomName As Boolean
      Get
        Return Not String.IsNullOrWhiteSpace(CustomName)
      End Get
    End Property

    ''' <summary>
    ''' Only the custom name is serialized, under the contract name "Name", and is omitted when
    ''' Nothing; the default name is always rebuilt from the link.
    ''' </summary>
    <DataMember(Name:="Name", EmitDefaultValue:=False)> _
    Friend Property CustomName As String

    Protected Sub New(ByVal id As String, ByVal name As String)
      MyBase.New(id)
      ' Goes through the Name setter, so a Nothing or blank name leaves the column without a
      ' custom name.
      Me.Name = name
    End Sub

    Protected Sub New(ByVal that As ViewColumn)
      MyBase.New(that)
      ' Copied directly, skipping the blank check, since the source already passed it.
      Me.CustomName = that.CustomName
    End Sub
  End Class

  ''' <summary>
  ''' Represents a collection of view columns.
  ''' </summary>
  <DataContract>
  Public MustInherit Class ViewColumnCollection(Of T As ViewColumn)
    Inherits QueryColumnRefCollection(Of T)

    Protected Sub New()
    End Sub

    ''' <summary>
    ''' Returns a hash map of customized columns by the id.
    ''' </summary>
    Friend Function GetCustomNames() As IDictionary(Of String, String)
      Return GetCustomNames(New Dictionary(Of String, String)())
    End Function

    ''' <summary>
    ''' Adds only customized columns and overwrites entries with the same id, so several collections
    ''' can be merged into one map. Example: columns A named "Total" and B uncustomized give {"A":
    ''' "Total"}.
    ''' </summary>
    Friend Function GetCustomNames(ByVal map As IDictionary(Of String, String)) As IDictionary(Of String, String)
      Dim col As ViewColumn
      For Each item In Me.Items
        col = item
        If (Not col.HasCustomName) Then Continue For
        map(item.Id) = col.CustomName
      Next
      Return map
    End Function
  End Class

  ''' <summary>
  ''' Represents the query boundaries, i.e. entity joins, columns, and condition.
  ''' </summary>
  <DataContract>
  Public NotInheritable Class ViewBounds
    ''' <summary>
    ''' Every part starts as an empty instance, so a new ViewBounds never has Nothing collections.
    ''' </summary>
    Private _anchor As New QueryAnchor()
    Private _columns As New ViewBoundsColumnCollection()
    Private _condition As New ViewCondition(LogicalOperator.AND)
    Private _searchCols As New ViewSearchColumnCollection()

    ''' <summary>
    ''' Returns the collection of entity joins.
    ''' </summary>
    <DataMember> _
    Public Property Anchor As QueryAnchor
      Get
        Return _anchor
      End Get
      Private Set(ByVal item As QueryAnchor)
        _anchor = item
      End Set
    End Property

    ''' <summary>
    ''' Returns the collection of columns.
    ''' </summary>
    <DataMember> _
    Public Property Columns As ViewBoundsColumnCollection
      Get
        Return _columns
      End Get
      Private Set(ByVal value As ViewBoundsColumnCollection)
        _columns = value
      End Set
    End Property

    <DataMember> _
    Public Property Condition As ViewCondition
      Get
        Return _condition
      End Get
      Private Set(ByVal value As ViewCondition)
        _condition = value
      End Set
    End Property

    ''' <summary>
    ''' Returns whether the query is based on common entities.
    ''' </summary>
    Public ReadOnly Property HasDocTypeTargets As Boolean
      Get
        ' True when the anchor lists at least one doc type.
        Return Anchor.DocTypes.Count > 0
      End Get
    End Property

    ''' <summary>
    ''' Returns whether the query is based on custom entities.
    ''' </summary>
    Public ReadOnly Property HasEntTypeTargets As Boolean
      Get
        ' True when the anchor itself holds at least one entry.
        Return Anchor.Count > 0
      End Get
    End Property

    ''' <summary>
    ''' Returns the collection of columns searched by keyword.
    ''' </summary>
    <DataMember> _
    Public Property SearchColumns As ViewSearchColumnCollection
      Get
        ' DataContractSerializer does not run field initializers, so a payload without this member
        ' would leave the field Nothing; the getter recreates an empty collection instead.
        If (_searchCols Is Nothing) Then _searchCols = New ViewSearchColumnCollection()
        Return _searchCols
      End Get
      Private Set(ByVal value As ViewSearchColumnCollection)
        _searchCols = value
      End Set
    End Property

    ''' <summary>
    ''' Empties each part in place; the same instances stay attached.
    ''' </summary>
    Public Sub Clear()
      Anchor.Clear()
      Columns.Clear()
      Condition.Clear()
      SearchColumns.Clear()
    End Sub

    ''' <summary>
    ''' Each part is replaced by its own clone; cloned columns still share their QueryColumn links
    ''' with the source.
    ''' </summary>
    Public Function Clone() As ViewBounds
      Dim that As ViewBounds
      that = New ViewBounds()
      that.Anchor = Anchor.Clone()
      that.Columns = Columns.Clone()
      that.Condition = Condition.Clone()
      that.SearchColumns = SearchColumns.Clone()
      Return that
    End Function

    Friend Sub Clean(ByVal pal As QueryPalette)
      ' Columns must be cleaned first so the map holds only palette-known, linked columns; the
      ' condition and search columns are then checked against that map, and reversing the order
      ' would let them link to columns about to be removed.
      Columns.Clean(pal)
      Dim bndMap As IDictionary(Of String, ViewBoundsColumn)
      bndMap = Columns.ToMap()
      ' Passes Nothing where ViewDesign.Clean passes its design-column map, since bounds have no
      ' design columns.
      Condition.Clean(pal, bndMap, Nothing)
      SearchColumns.Clean(pal, bndMap)
    End Sub

    ''' <summary>
    ''' Only the anchor is cloned with the other bounds as argument; columns, condition and search
    ''' columns come from this instance alone.
    ''' </summary>
    Friend Function Clone(ByVal that As ViewBounds) As ViewBounds
      Return New ViewBounds With {
        .Anchor = Anchor.Clone(that.Anchor),
        .Columns = Columns.Clone(),
        .Condition = Condition.Clone(),
        .SearchColumns = SearchColumns.Clone()
      }
    End Function
  End Class

  ''' <summary>
  ''' Represents a column of the view bounds.
  ''' </summary>
  <DataContract(Name:="Column")>
  Public Class ViewBoundsColumn
    Inherits ViewColumn

    ''' <summary>
    ''' Name is optional; Nothing leaves no custom name.
    ''' </summary>
    Public Sub New(ByVal id As String, Optional ByVal name As String = Nothing)
      MyBase.New(id, name)
    End Sub

    Protected Sub New(ByVal that As ViewBoundsColumn)
      MyBase.New(that)
    End Sub

    ''' <summary>
    ''' The copy keeps the id, the palette link and the custom name.
    ''' </summary>
    Friend Function Clone() As ViewBoundsColumn
      Return New ViewBoundsColumn(Me)
    End Function
  End Class

  ''' <summary>
  ''' Represents a collection of view bound columns.
  ''' </summary>
  <DataContract>
  Public Class ViewBoundsColumnCollection
    Inherits ViewColumnCollection(Of ViewBoundsColumn)

    Friend Sub New()
    End Sub

    ''' <summary>
    ''' Links columns to the palette and removes unknown columns.
    ''' </summary>
    Friend Sub Clean(ByVal pal As QueryPalette)
      ' Iterates a snapshot from ToList so removing from Items inside the loop does not break the
      ' enumeration.
      For Each item In Me.Items.ToList()
        Dim pCol = pal(item.Id)
        If (pCol Is Nothing) Then
          Me.Items.Remove(item)
        Else
          item.QueryColumn = pCol
        End If
        ' A custom name equal to the default is dropped, so the column follows later changes to
        ' its palette name. Example: palette name "Amount" and custom name "Amount" leave
        ' CustomName Nothing.
        If (item.CustomName = item.DefaultName) Then item.CustomName = Nothing
      Next
    End Sub

    Friend Function Clone() As ViewBoundsColumnCollection
      Dim that As ViewBoundsColumnCollection
      that = New ViewBoundsColumnCollection()
      For Each item In Me.Items
        ' Adds to Items directly, skipping Add's duplicate check, so the copy matches the source
        ' list exactly.
        that.Items.Add(item.Clone())
      Next
      Return that
    End Function
  End Class

  ''' <summary>
  ''' Represents a column searched by keyword.
  ''' </summary>
  <DataContract(Name:="Column")>
  Public Class ViewSearchColumn
    Inherits QueryColumnRef

    ''' <summary>
    ''' Bounds column this search column resolves to, set by Clean when bounds exist.
    ''' </summary>
    Private _bounds As ViewBoundsColumn

    Public Overrides Property Name As String
      Get
        ' When linked to a bounds column, the name follows that column, including its custom name;
        ' otherwise the palette name.
        If (BoundsColumn Is Nothing) Then Return DefaultName
        Return BoundsColumn.Name
      End Get
      Set(value As String)
        Throw New NotSupportedException()
      End Set
    End Property

    Public Property BoundsColumn As ViewBoundsColumn
      Get
        Return _bounds
      End Get
      Friend Set(ByVal value As ViewBoundsColumn)
        _bounds = value
      End Set
    End Property

    Public Sub New(ByVal id As String)
      MyBase.New(id)
    End Sub

    Protected Sub New(ByVal that As ViewSearchColumn)
      MyBase.New(that)
      ' Shares the same bounds column object as the source.
      BoundsColumn = that.BoundsColumn
    End Sub

    Friend Function Clone() As ViewSearchColumn
      Return New ViewSearchColumn(Me)
    End Function
  End Class

  ''' <summary>
  ''' Represents a collection of columns searched by keyword.
  ''' </summary>
  <DataContract>
  Public Class ViewSearchColumnCollection
    Inherits QueryColumnRefCollection(Of ViewSearchColumn)

    Friend Sub New()
    End Sub

    Friend Function Clone() As ViewSearchColumnCollection
      Dim that As ViewSearchColumnCollection
      that = New ViewSearchColumnCollection()
      For Each item In Me.Items
        ' Uses Add, unlike the bounds collection clone, so duplicate ids collapse to the first.
        that.Add(item.Clone())
      Next
      Return that
    End Function

    ''' <summary>
    ''' Explicit search columns count only when they also appear among the design columns in dcMap;
    ''' with no explicit search columns, every design column whose QueryColumn reports IsSearchable
    ''' is used. Example: search {A, B} with design {A, C} searches only A.
    ''' </summary>
    Friend Function ToFilter(ByVal keywords As String, ByVal dcMap As IDictionary(Of String, ViewDesignColumn)) As FilterExpression
      Dim cols As New Dictionary(Of String, QueryColumn)()
      If (Me.Count > 0) Then
        For Each item In Me.Items
          ' Uses the search column's own link, so Clean must have run before this.
          If (dcMap.ContainsKey(item.Id)) Then cols(item.Id) = item.QueryColumn
        Next
      Else
        For Each col In dcMap.Values
          ' Design columns must already be linked; an unlinked one would fail at IsSearchable.
          Dim qCol = col.QueryColumn
          ' Keyed by id, so each column adds exactly one filter.
          If (qCol.IsSearchable) Then cols(col.Id) = qCol
        Next
      End If
      If (cols.Count = 0) Then
        ' No usable columns yields Nothing rather than an empty OR group.
        Return Nothing
      End If
      Dim comp As CompositeFilter
      ' Keywords are trimmed once, so "  foo " matches as "foo" in every column.
      keywords = keywords.Trim()
      ' OR means a row matches when any searched column contains the keywords.
      comp = New CompositeFilter(LogicalOperator.OR)
      For Each col In cols.Values
        Dim fCon As FilterExpression
        fCon = col.CreateFilter(FilterOperator.Contains, keywords)
        comp.Filters.Add(fCon)
      Next
      Return comp
    End Function

    ''' <summary>
    ''' Links columns to the palette.
    ''' </summary>
    Friend Sub Clean(ByVal pal As QueryPalette, ByVal bounds As IDictionary(Of String, ViewBoundsColumn))
      For Each item In Me.Items.ToList()
        Dim bCol As ViewBoundsColumn

        ' With bounds present, a search column must be a bounds column and takes its palette link
        ' from it; with no bounds, it is linked straight to the palette.
        If (bounds.Count > 0) Then
          bCol = Nothing
          If (Not bounds.TryGetValue(item.Id, bCol)) Then
            Me.Items.Remove(item)
          Else
            item.BoundsColumn = bCol
            item.QueryColumn = bCol.QueryColumn
          End If
        Else
          Dim pCol As QueryColumn
          pCol = pal(item.Id)
          If (pCol Is Nothing) Then
            Me.Items.Remove(item)
          Else
            item.QueryColumn = pCol
          End If
        End If
      Next
    End Sub
  End Class

  ''' <summary>
  ''' Represents a collection of filters by column.
  ''' </summary>
  <DataContract>
  Public Class ColumnFilterCollection
    Inherits ViewFilterCollection

    Default Public Overloads ReadOnly Property Filter(ByVal colId As String) As ViewFilter
      Get
        ' Linear search by ordinal id comparison; Nothing when absent.
        For Each item In Me.Items
          If (item.Id.Equals(colId)) Then Return item
        Next
        Return Nothing
      End Get
    End Property

    Friend Sub New()
    End Sub

    Public Overrides Sub Add(ByVal item As ViewFilter)
      ' Replacing first keeps at most one filter per column; the newest filter is appended at the
      ' end.
      Remove(item.Id)
      MyBase.Add(item)
    End Sub

    Public Function Contains(ByVal colId As String) As Boolean
      Return Filter(colId) IsNot Nothing
    End Function

    Public Function Remove(ByVal colId As String) As Boolean
      Dim found As ViewFilter
      found = Me(colId)
      ' Result comes from List.Remove, true when the filter was found and removed.
      If (found IsNot Nothing) Then Return Items.Remove(found)
      Return False
    End Function

    Friend Overrides Sub Clean(ByVal pal As QueryPalette, ByVal bounds As IDictionary(Of String, ViewBoundsColumn), ByVal design As IDictionary(Of String, ViewDesignColumn))
      For Each item In Me.Items.ToList()
        Dim dCol As ViewDesignColumn
        dCol = Nothing
        ' A filter survives only if its column is in the design; it is then checked against bounds
        ' or palette like the other parts.
        If (Not design.TryGetValue(item.Id, dCol)) Then
          Items.Remove(item)
        Else
          item.DesignColumn = dCol
          If (bounds.Count > 0) Then
            Dim bCol As ViewBoundsColumn
            bCol = Nothing
            If (Not bounds.TryGetValue(item.Id, bCol)) Then
              Me.Items.Remove(item)
            Else
              item.BoundsColumn = bCol
              item.QueryColumn = bCol.QueryColumn
            End If
          Else
            Dim pCol As QueryColumn
            pCol = pal(item.Id)
            If (pCol Is Nothing) Then
              Me.Items.Remove(item)
            Else
              item.QueryColumn = pCol
            End If
          End If
        End If
      Next
    End Sub

    Friend Function Clone() As ColumnFilterCollection
      Dim that As ColumnFilterCollection
      that = New ColumnFilterCollection()
      For Each item In Me.Items
        ' Goes through the overridden Add, so a repeated id keeps the last filter.
        that.Add(item.Clone())
      Next
      Return that
    End Function
  End Class

  ''' <summary>
  ''' Represents the query factors.
  ''' </summary>
  <DataContract>
  Public NotInheritable Class ViewDesign
    Private _columns As New ViewDesignColumnCollection()
    Private _colFilters As New ColumnFilterCollection()
    Private _condition As New ViewCondition(LogicalOperator.AND)
    Private _orderBy As New ViewOrderCollection()

    ''' <summary>
    ''' Returns the collection of columns.
    ''' </summary>
    <DataMember> _
    Public Property Columns As ViewDesignColumnCollection
      Get
        Return _columns
      End Get
      Private Set(ByVal value As ViewDesignColumnCollection)
        _columns = value
      End Set
    End Property

    <DataMember> _
    Public Property ColumnFilters As ColumnFilterCollection
      Get
        ' Recreated when deserialization left it Nothing, like SearchColumns in ViewBounds.
        If (_colFilters Is Nothing) Then _colFilters = New ColumnFilterCollection()
        Return _colFilters
      End Get
      Private Set(value As ColumnFilterCollection)
        _colFilters = value
      End Set
    End Property

    <DataMember> _
    Public Property Condition As ViewCondition
      Get
        Return _condition
      End Get
      Private Set(ByVal value As ViewCondition)
        _condition = value
      End Set
    End Property

    <DataMember> _
    Public Property OrderBy As ViewOrderCollection
      Get
        Return _orderBy
      End Get
      Private Set(ByVal value As ViewOrderCollection)
        _orderBy = value
      End Set
    End Property

    ''' <summary>
    ''' Empties each part in place; the instances are kept.
    ''' </summary>
    Public Sub Clear()
      Columns.Clear()
      Condition.Clear()
      OrderBy.Clear()
      ColumnFilters.Clear()
    End Sub

    Public Function Clone() As ViewDesign
      Dim that As ViewDesign
      that = New ViewDesign()
      that.Columns = Columns.Clone()
      that.ColumnFilters = ColumnFilters.Clone()
      that.Condition = Condition.Clone()
      that.OrderBy = OrderBy.Clone()
      Return that
    End Function

    ''' <summary>
    ''' Takes the bounds map, so ViewBounds.Clean must run first. Columns are cleaned before their
    ''' map is built, so filters, condition and ordering see only surviving design columns; OrderBy
    ''' receives the design map alone.
    ''' </summary>
    Friend Sub Clean(ByVal pal As QueryPalette, ByVal bounds As IDictionary(Of String, ViewBoundsColumn))
      Columns.Clean(pal, bounds)
      Dim dsgMap As IDictionary(Of String, ViewDesignColumn)
      dsgMap = Columns.ToMap()
      ColumnFilters.Clean(pal, bounds, dsgMap)
      Condition.Clean(pal, bounds, dsgMap)
      OrderBy.Clean(dsgMap)
    End Sub
  End Class

  ''' <summary>
  ''' Represents a column of the view design.
  ''' </summary>
  <DataContract(Name:="Column")>
  Public Class ViewDesignColumn
    Inherits ViewColumn

    ''' <summary>
    ''' Final fallback width when neither the column nor its palette column gives one.
    ''' </summary>
    Private Const DefaultWidth As Integer = 100

    ''' <summary>
    ''' Nullable so an unset width can be told from an explicit one.
    ''' </summary>
    Private _width As Integer?
    Private _bounds As ViewBoundsColumn

    Public Property BoundsColumn As ViewBoundsColumn
      Get
        Return _bounds
      End Get
      Friend Set(ByVal value As ViewBoundsColumn)
        _bounds = value
      End Set
    End Property

    Public Overrides ReadOnly Property DefaultName As String
      Get
        ' Prefers the bounds column's name, custom or default, so a name given in the bounds
        ' carries into the design.
        If (BoundsColumn Is Nothing) Then Return MyBase.DefaultName
        Return BoundsColumn.Name
      End Get
    End Property

    <DataMember> _
    Public Property Width As Integer
      Get
        ' Resolves as explicit width, then palette width, then 100. Example: no explicit width and
        ' palette width 150 gives 150. Serialization reads this getter, so the resolved value is
        ' saved and becomes explicit when read back.
        If (_width.HasValue) Then Return _width.Value
        If (Me.QueryColumn IsNot Nothing) Then
          If (Me.QueryColumn.Width.HasValue) Then Return Me.QueryColumn.Width.Value
        End If
        Return DefaultWidth
      End Get
      Set(ByVal value As Integer)
        _width = value
      End Set
    End Property

    ''' <summary>
    ''' Nothing means no per-column choice and is omitted from the serialized form.
    ''' </summary>
    <DataMember(EmitDefaultValue:=False)> _
    Public Property WordWrap As Boolean?

    Public Sub New(ByVal id As String, Optional ByVal name As String = Nothing)
      MyBase.New(id, name)
    End Sub

    Protected Sub New(ByVal that As ViewDesignColumn)
      MyBase.New(that)
      ' Copies the resolved width, so the clone always has an explicit width.
      Me.Width = that.Width
      Me.WordWrap = that.WordWrap
    End Sub

    Public Function GetFullName(Optional ByVal fmt As String = "{0} ({1})") As String
      ' Precedence: own custom name, then the bounds column's custom name, then the palette full
      ' name built with fmt; Nothing when unlinked.
      If (HasCustomName) Then Return CustomName
      If (BoundsColumn IsNot Nothing AndAlso BoundsColumn.HasCustomName) Then Return BoundsColumn.CustomName
      If (Me.QueryColumn Is Nothing) Then Return Nothing
      Return Me.QueryColumn.GetFullName(fmt)
    End Function

    Friend Shadows Function Clone() As ViewDesignColumn
      Return New ViewDesignColumn(Me)
    End Function
  End Class

  ''' <summary>
  ''' Represents a collection of view design columns.
  ''' </summary>
  <DataContract>
  Public Class ViewDesignColumnCollection
    Inherits ViewColumnCollection(Of ViewDesignColumn)

    ''' <summary>
    ''' Collection-wide word-wrap flag, serialized with the columns.
    ''' </summary>
    <DataMember> _
    Public Property WordWrap As Boolean

    Friend Sub New()
    End Sub

    Public Sub InsertBefore(ByVal colId As String, ByVal item As ViewDesignColumn)
      Dim index As Integer
      ' An id already present is ignored before colId is checked, so no exception is raised in
      ' that case.
      If (Me.Contains(item.Id)) Then Exit Sub
      index = IndexOf(colId)
      If (index < 0) Then Throw New ArgumentOutOfRangeException("colId", $"Column ID '{colId}' not found!")
      Me.Items.Insert(index, item)
    End Sub

    Public Sub InsertAfter(ByVal colId As String, ByVal item As ViewDesignColumn)
      Dim index As Integer
      If (Me.Contains(item.Id)) Then Exit Sub
      index = IndexOf(colId)
      If (index < 0) Then Throw New ArgumentOutOfRangeException("colId", $"Column ID '{colId}' not found!")
      ' Inserting after the last item appends.
      If (index = Me.Items.Count - 1) Then
        Me.Items.Add(item)
      Else
        Me.Items.Insert(index + 1, item)
      End If
    End Sub

    ''' <summary>
    ''' Moves a column to a specified index.
    ''' </summary>
    Public Sub Move(ByVal colId As String, ByVal index As Integer)
      Dim col As ViewDesignColumn
      ' The index applies to the list after removal. Example: [A, B, C] with Move("A", 2) gives
      ' [B, C] then [B, C, A].
      col = Column(colId)
      ' Unknown ids are ignored.
      If (col Is Nothing) Then Exit Sub
      Me.Items.Remove(Column(colId))
      Me.Items.Insert(index, col)
    End Sub

    ''' <summary>
    ''' Update the columns by retaining state and ordering of the provided columns.
    ''' </summary>
    Public Sub Update(ByVal cols As IEnumerable(Of ViewDesignColumn))
      Dim old As IDictionary(Of String, ViewDesignColumn)
      ' Old columns are mapped before Clear empties the list.
      old = Me.ToMap()
      Me.Clear()
      ' The new list is taken in the given order as is, without Add's duplicate check.
      Me.Items.AddRange(cols)
      For Each item In Me.Items
        Dim col As ViewDesignColumn
        col = Nothing
        ' Only width is kept from the old column with the same id; custom names and word wrap come
        ' from the new columns. The resolved width is copied, so it becomes explicit.
        If (old.TryGetValue(item.Id, col)) Then item.Width = col.Width
      Next
    End Sub

    ''' <summary>
    ''' Remove columns not in the bounds and links bounds and query columns.
    ''' </summary>
    Friend Sub Clean(ByVal pal As QueryPalette, ByVal bounds As IDictionary(Of String, ViewBoundsColumn))
      For Each item In Me.Items.ToList()
        ' Same linking rule as search columns: bounds columns when bounds exist, otherwise the
        ' palette.
        If (bounds.Count > 0) Then
          Dim bCol As ViewBoundsColumn
          bCol = Nothing
          If (Not bounds.TryGetValue(item.Id, bCol)) Then
            Items.Remove(item)
          Else
            item.BoundsColumn = bCol
            item.QueryColumn = bCol.QueryColumn
          End If
        Else
          Dim pCol As QueryColumn
          pCol = pal(item.Id)
          If (pCol Is Nothing) Then
            Me.Items.Remove(item)
          Else
            item.QueryColumn = pCol
          End If
        End If
        ' Drops a custom name equal to the default, which may be the bounds column's name, so the
        ' design column follows it.
        If (item.CustomName = item.DefaultName) Then item.CustomName = Nothing
      Next
    End Sub

    Friend Shadows Function Clone() As ViewDesignColumnCollection
      Dim that As ViewDesignColumnCollection
      that = New ViewDesignColumnCollection()
      ' Copies the collection flag, then items directly without duplicate checks.
      that.WordWrap = WordWrap
      For Each item In Me.Items
        that.Items.Add(item.Clone())
      Next
      Return that
    End Function
  End Class

  ''' <summary>
  ''' Designates the sort behavior.
  ''' </summary>
  <DataContract(Name:="Order")>
  Public Class ViewOrder
    ''' <summary>
    ''' Id of the column to sort by; matched against design column ids when OrderBy is cleaned.
    ''' </summary>
    Private _id As String
    <DataMember()> _
    Public Property Id As String
      Get
        Return _id
      End Get
      Private Set(ByVal value As String)
        _id = value
      End Set
    End Property

    Private _dir As OrderDirection
    ''' <summary>
    ''' Returns the order direction.
    ''' </summary>
    <DataMember()> _
    Public Property Direction As OrderDirection
      Get
        Return _dir
      End Get
      Private Set(ByVal value As OrderDirection)
        _dir = value
      End Set
    End Property

    ''' <summary>
    ''' Direction defaults to ascending.
    ''' </summary>
    Public Sub New(ByVal colId As String, Optional ByVal dir As OrderDirection = OrderDirection.Ascending)
      Id = colId
      Direction = dir
    End Sub

    Friend Function Clone() As ViewOrder
      Return New ViewOrder(Id, Direction)
    End Function
  End Class
End Namespace
