' Defines ViewFilter, a single column filter holding a column id, a FilterOperator, a raw Value
' and an optional display Verse, plus ViewFilterCollection as its list wrapper. Clean binds each
' filter to its column objects. It uses the bounds column and that column's query column when
' bounds are given, otherwise the palette's column. It also binds the design column, whose name
' then becomes the filter's Name. ToFilter turns an active filter into a FilterExpression through
' the palette, and ToSummary renders it as HTML-encoded text shaped by SummarySettings. Counting
' and cloning in the collection feed the same operations on ViewCondition.
Imports System.Runtime.Serialization
Imports System.Web ' HttpUtility

Namespace Queries

    <DataContract([Namespace]:="http://schemas.datacontract.org/2004/07/LorroZa.Core.Queries", Name:="Filter")>
    Public NotInheritable Class ViewFilter
        Inherits QueryColumnRef

#Region " Structures "

        ''' <summary>
        ''' Each format string takes one {0} placeholder filled in by String.Format; the defaults
        ''' pass values through unchanged.
        ''' </summary>
        Public NotInheritable Class SummarySettings

            Public Sub New()
            End Sub

            Public Property ConditionFormat() As String = "{0}"

            Public Property NameFormat() As String = "{0}"

            Public Property OperatorFormat() As String = "{0}"

            Public Property ValueFormat() As String = "{0}"

            ''' <summary>
            ''' The paren strings carry their own inner spaces, so a nested summary reads as ( text
            ''' ).
            ''' </summary>
            Public Property LeftParen() As String = "( "

            Public Property RightParen() As String = " )"

            Public Property IncludeBounds() As Boolean = False

            Public Property IncludeDesign() As Boolean = True

            Public Property IncludeColumnFilters() As Boolean = False

        End Class

#End Region

#Region " Lifecycle "

        ''' <summary>
        ''' verse is optional display text. enabled defaults to True, unlike a ViewCondition, whose
        ''' IsEnabled starts as False.
        ''' </summary>
        Public Sub New(ByVal colId As String, ByVal oper As FilterOperator, ByVal value As String, Optional ByVal verse As String = Nothing, Optional ByVal enabled As Boolean = True)
            MyBase.New(colId)
            Me.IsEnabled = enabled
            Me.Operator = oper
            Me.Value = value
            Me.Verse = verse
        End Sub

        ''' <summary>
        ''' The copy shares the source's bounds, design and query column references rather than copying
        ''' them.
        ''' </summary>
        Protected Sub New(ByVal that As ViewFilter)
            MyBase.New(that)
            Me.IsEnabled = that.IsEnabled
            Me.Operator = that.Operator
            Me.Value = that.Value
            Me.Verse = that.Verse
            Me.BoundsColumn = that.BoundsColumn
            Me.DesignColumn = that.DesignColumn
            Me.QueryColumn = that.QueryColumn
        End Sub

#End Region

#Region " Read-only Properties "

        Public Overrides Property Name As String
            Get
                ' Name is resolved in this order: design column name, then bounds column name,
                ' then the base default. The property stays read-only because the setter always
                ' throws.
                Return If(DesignColumn Is Nothing, DefaultName, DesignColumn.Name)
            End Get
            Set(value As String)
                Throw New NotSupportedException()
            End Set
        End Property

        Public Overrides ReadOnly Property DefaultName As String
            Get
                Return If(BoundsColumn Is Nothing, MyBase.DefaultName, BoundsColumn.Name)
            End Get
        End Property

        ''' <summary>
        ''' An enabled filter whose operator is in EmptyOperators needs no Value. Any other non-zero
        ''' operator needs a non-empty Value. A zero operator is never active.
        ''' </summary>
        Public ReadOnly Property IsActive() As Boolean
            Get
                Return IsEnabled AndAlso HasOperator AndAlso (IsValueNotRequired OrElse HasValue)
            End Get
        End Property

        Private ReadOnly Property HasOperator() As Boolean
            Get
                Return Me.Operator <> 0
            End Get
        End Property

        Private ReadOnly Property HasValue() As Boolean
            Get
                Return Not String.IsNullOrEmpty(Me.Value)
            End Get
        End Property

        Private ReadOnly Property IsValueNotRequired() As Boolean
            Get
                ' EmptyOperators is a flag mask; any shared bit marks the operator as one that
                ' takes no value.
                Return (Me.Operator And FilterOperator.EmptyOperators) <> 0
            End Get
        End Property

#End Region

#Region " ViewColumn Properties "

        Private _bounds As ViewBoundsColumn

        Private _design As ViewDesignColumn

        ''' <summary>
        ''' The setter is Friend, so only Clean and the copy constructor bind columns.
        ''' </summary>
        Public Property BoundsColumn As ViewBoundsColumn
            Get
                Return _bounds
            End Get
            Friend Set(value As ViewBoundsColumn)
                _bounds = value
            End Set
        End Property

        Public Property DesignColumn As ViewDesignColumn
            Get
                Return _design
            End Get
            Friend Set(value As ViewDesignColumn)
                _design = value
            End Set
        End Property

#End Region

#Region " Data Members "

        <DataMember>
        Public Property IsEnabled() As Boolean

        <DataMember>
        Public Property [Operator]() As FilterOperator

        ''' <summary>
        ''' EmitDefaultValue False leaves Nothing strings out of the serialized output, so they come
        ''' back as Nothing.
        ''' </summary>
        <DataMember(EmitDefaultValue:=False)>
        Public Property Value() As String

        <DataMember(EmitDefaultValue:=False)>
        Public Property Verse() As String

#End Region

#Region " Public Methods "

        ''' <summary>
        ''' pal(Me.Id) is used without a null check. The id must therefore be in the palette,
        ''' and Clean drops filters whose column is missing when no bounds are given.
        ''' </summary>
        Public Function ToFilter(ByVal pal As QueryPalette) As FilterExpression
            Dim col As QueryColumn = pal(Me.Id)
            Dim func As QueryFunction = Nothing
            ' Date columns are handled specially. An integer Value such as 7 selects the scalar
            ' diff-days function. A non-integer Value leaves func as Nothing, and the value goes
            ' to CreateFilter unchanged.
            If col.FilterType.Equals(GetType(Date)) Then
                Dim days As Integer = 0
                If Integer.TryParse(Me.Value, days) Then
                    func = QueryFunction.GetFunction("diff-days", QueryFunctionType.Scalar, col.FilterType, True)
                End If
            End If
            Return col.CreateFilter(Me.Operator, Me.Value, func)
        End Function

#End Region

#Region " Internal Methods "

        Friend Function Clone() As ViewFilter
            Return New ViewFilter(Me)
        End Function

#Region " Summary "

        Friend Function ToSummary(ByVal settings As SummarySettings) As String
            ' Callers must check IsActive first; ViewCondition.ToSummary does this.
            If Not IsActive Then Throw New NotSupportedException()

            Dim buf As String
            Dim col As String = String.Format(settings.NameFormat, Me.Name)
            Dim oper As String = String.Format(settings.OperatorFormat, OperatorInfo.GetOperator(Me.Operator).Name)
            ' Operators that need no value print as the column and the operator only, with no
            ' value literal.
            If (Me.Operator And FilterOperator.EmptyOperators) <> 0 Then
                buf = String.Format("{0} {1}", col, oper)
            Else
                ' Verse replaces Value in the summary when it has visible text; a Verse that is
                ' empty or only whitespace falls back to Value.
                Dim val As String = If(String.IsNullOrWhiteSpace(Me.Verse), Me.Value, Me.Verse)
                ' Encoding happens before ValueFormat is applied, so markup in ValueFormat is
                ' kept, while a value such as a<b becomes a&lt;b.
                Dim lit As String = String.Format(settings.ValueFormat, Encode(val))
                buf = String.Format("{0} {1} {2}", col, oper, lit)
            End If

            Return buf
        End Function

        Private Shared Function Encode(ByVal str As String) As String
            Return HttpUtility.HtmlEncode(str)
        End Function

#End Region

#End Region

    End Class

#Region " Collection "

    <System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/LorroZa.Core.Queries")>
    Public Class ViewFilterCollection
        Implements IEnumerable(Of ViewFilter)

#Region " Lifecycle "

        Friend Sub New()
            Items = New List(Of ViewFilter)()
        End Sub

#End Region

#Region " Read-only Properties "

        Public ReadOnly Property Count() As Integer
            Get
                Return Items.Count
            End Get
        End Property

#End Region

#Region " Public Methods "

        Public Overridable Sub Add(ByVal item As ViewFilter)
            Items.Add(item)
        End Sub

        Public Sub Clear()
            Items.Clear()
        End Sub

        Public Overridable Function GetEnumerator() As IEnumerator(Of ViewFilter) Implements IEnumerable(Of ViewFilter).GetEnumerator
            Return Items.GetEnumerator()
        End Function

        Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

#End Region

#Region " Internal Methods "

        Friend Overridable Sub Clean(ByVal pal As QueryPalette, ByVal bounds As IDictionary(Of String, ViewBoundsColumn), ByVal design As IDictionary(Of String, ViewDesignColumn))
            ' Loops over a ToList snapshot so that Items.Remove inside the loop does not break the
            ' enumeration.
            For Each filter As ViewFilter In Items.ToList()

                ' clean bounds, design references
                If bounds.Count > 0 Then
                    Dim bcolumn As ViewBoundsColumn = Nothing
                    If Not bounds.TryGetValue(filter.Id, bcolumn) Then
                        Items.Remove(filter)
                    Else
                        filter.BoundsColumn = bcolumn
                        filter.QueryColumn = bcolumn.QueryColumn
                    End If
                Else
                    Dim col As QueryColumn = pal(filter.Id)
                    If col Is Nothing Then
                        Items.Remove(filter)
                    Else
                        filter.QueryColumn = col
                    End If
                End If
                ' design is optional; a filter with no matching design column keeps whatever
                ' DesignColumn it already had.
                If Not design Is Nothing Then
                    Dim dcolumn As ViewDesignColumn = Nothing
                    If design.TryGetValue(filter.Id, dcolumn) Then
                        filter.DesignColumn = dcolumn
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Copies each filter through the copy constructor, which shares column objects with the
        ''' source.
        ''' </summary>
        Friend Function Clone() As ViewFilterCollection
            Dim copy As New ViewFilterCollection()
            For Each filter As ViewFilter In Items
                copy.Add(filter.Clone())
            Next
            Return copy
        End Function

        ''' <summary>
        ''' Counts filters one by one. There is no IsEnabled gate at collection level; that gate
        ''' lives on ViewCondition.
        ''' </summary>
        Friend Function GetActiveFilterCount() As Integer
            Dim total As Integer = 0
            For Each filter As ViewFilter In Items
                If filter.IsActive Then total += 1
            Next
            Return total
        End Function

        Friend Function HasActiveFilters() As Boolean
            For Each filter As ViewFilter In Items
                If filter.IsActive Then Return True
            Next
            Return False
        End Function

#End Region

#Region " Private Members "

#Region " Properties "

        <System.Runtime.Serialization.DataMemberAttribute()>
        Protected Property Items() As List(Of ViewFilter)

#End Region

#End Region

    End Class

#End Region

End Namespace
