' Models a tree of filter criteria. Each ViewCondition joins its own ViewFilter list and its
' nested ViewCondition children with one LogicalOperator, and can be switched off as a whole. The
' same recursion drives counting active filters, building a CompositeFilter against a
' QueryPalette, writing a readable summary, cloning, and cleaning column references. Each node
' hands the work to its Filters and Conditions collections. ViewConditionCollection is the list
' wrapper for the children, and both classes are data contracts, so their members round-trip
' through DataContract serialization.
Imports System.Runtime.Serialization
Imports System.Text


Namespace Queries

    <DataContract([Namespace]:="http://schemas.datacontract.org/2004/07/LorroZa.Core.Queries", Name:="Condition")> _
    Public NotInheritable Class ViewCondition

#Region " Lifecycle "

        Public Sub New(ByVal oper As LogicalOperator)
            Me.Operator = oper
        End Sub

#End Region

#Region " Public Methods "

        ''' <summary>
        ''' Empties both child lists but leaves IsEnabled and Operator as they were.
        ''' </summary>
        Public Sub Clear()
            Conditions.Clear()
            Filters.Clear()
        End Sub

        ''' <summary>
        ''' A disabled condition contributes zero for its whole subtree, even if nested conditions
        ''' are enabled. Example: two active filters plus an enabled child holding one active filter
        ''' gives 3.
        ''' </summary>
        Public Function GetActiveFilterCount() As Integer
            Dim total As Integer = 0
            If IsEnabled Then
                total += Filters.GetActiveFilterCount()
                total += Conditions.GetActiveFilterCount()
            End If
            Return total
        End Function

        ''' <summary>
        ''' Stops at the first hit and uses the same IsEnabled gate as GetActiveFilterCount, so it
        ''' returns True exactly when that count is above zero.
        ''' </summary>
        Public Function HasActiveFilters() As Boolean
            If IsEnabled Then
                If Filters.HasActiveFilters() Then Return True
                If Conditions.HasActiveFilters() Then Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Only the children are gated here: inactive filters and child conditions without active
        ''' filters are skipped. This node's own IsEnabled is not checked, so callers decide whether
        ''' to call it. With nothing active, the result is an empty CompositeFilter.
        ''' </summary>
        Public Function ToFilter(ByVal pal As QueryPalette) As FilterExpression
            Dim fe As New CompositeFilter(Me.Operator)
            For Each vf As ViewFilter In Filters
                If vf.IsActive Then fe.Filters.Add(vf.ToFilter(pal))
            Next
            For Each vc As ViewCondition In Conditions
                If vc.HasActiveFilters() Then fe.Filters.Add(vc.ToFilter(pal))
            Next
            Return fe
        End Function

#End Region

#Region " Internal Methods "

        ''' <summary>
        ''' Rebinds column references for the whole subtree; ViewFilterCollection.Clean may drop
        ''' filters whose column is not found, and design may be Nothing.
        ''' </summary>
        Friend Sub Clean(ByVal pal As QueryPalette, ByVal bounds As IDictionary(Of String, ViewBoundsColumn), Optional ByVal design As IDictionary(Of String, ViewDesignColumn) = Nothing)
            Filters.Clean(pal, bounds, design)
            Conditions.Clean(pal, bounds, design)
        End Sub

        ''' <summary>
        ''' Deep copy: both collections are rebuilt through their Clone methods, so changing the
        ''' copy's lists does not affect the original.
        ''' </summary>
        Friend Function Clone() As ViewCondition
            Return New ViewCondition(Me.Operator) With { _
                    .Operator = Me.Operator, _
                    .IsEnabled = Me.IsEnabled, _
                    .Conditions = Me.Conditions.Clone(), _
                    .Filters = Me.Filters.Clone() _
                }
        End Function

#Region " Summary "

        Friend Function ToSummary(ByVal settings As ViewFilter.SummarySettings) As String
            Dim buf As New StringBuilder
            ' With the default ConditionFormat of {0}, the separator is the operator's enum name
            ' with one space on each side.
            Dim sep As String = String.Format(" {0} ", String.Format(settings.ConditionFormat, Me.Operator.ToString()))
            Dim hasA As Boolean = False
            For Each filter As ViewFilter In Filters
                If filter.IsActive Then
                    ' hasA records that something has already been written, so the separator goes
                    ' only between items and never before the first.
                    If hasA Then buf.Append(sep) Else hasA = True
                    buf.Append(filter.ToSummary(settings))
                End If
            Next
            For Each condition As ViewCondition In Conditions
                If condition.HasActiveFilters Then
                    If hasA Then buf.Append(sep) Else hasA = True
                    ' Nested conditions are wrapped in the paren strings. With the defaults,
                    ' active filters A and B and a child holding C read as A sep B sep ( C ).
                    buf.Append(settings.LeftParen)
                    buf.Append(condition.ToSummary(settings))
                    buf.Append(settings.RightParen)
                End If
            Next
            Return buf.ToString()
        End Function

#End Region

#End Region

#Region " Private Members "

        ''' <summary>
        ''' Starts empty. DataContract deserialization does not run field initializers, so there the
        ''' list comes in through the Conditions property setter.
        ''' </summary>
        Private _conditions As New ViewConditionCollection()

        Private _filters As New ViewFilterCollection()

#Region " Properties "

        <DataMember()>
        Public Property Conditions() As ViewConditionCollection
            Get
                Return _conditions
            End Get
            Protected Set(value As ViewConditionCollection)
                _conditions = value
            End Set
        End Property

        <DataMember()>
        Public Property Filters() As ViewFilterCollection
            Get
                Return _filters
            End Get
            Protected Set(value As ViewFilterCollection)
                _filters = value
            End Set
        End Property

        ''' <summary>
        ''' Defaults to False, so a condition created with New counts no filters until it is
        ''' enabled.
        ''' </summary>
        <DataMember()>
        Public Property IsEnabled() As Boolean

        <DataMember()>
        Public Property [Operator]() As LogicalOperator

#End Region

#End Region

    End Class

#Region " Collections "

    <System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/LorroZa.Core.Queries")>
    Public Class ViewConditionCollection
        Implements IEnumerable(Of ViewCondition)

#Region " Lifecycle "

        ''' <summary>
        ''' Friend, so only this assembly creates these collections; other code reaches them through
        ''' a ViewCondition.
        ''' </summary>
        Friend Sub New()
            Items = New List(Of ViewCondition)()
        End Sub

#End Region

#Region " Public Methods "

        ''' <summary>
        ''' There is no duplicate check: the same condition can be added twice and is then counted
        ''' twice.
        ''' </summary>
        Public Overridable Sub Add(ByVal item As ViewCondition)
            Items.Add(item)
        End Sub

        Public Sub Clear()
            Items.Clear()
        End Sub

        Public Overridable Function GetEnumerator() As IEnumerator(Of ViewCondition) Implements IEnumerable(Of ViewCondition).GetEnumerator
            Return Items.GetEnumerator()
        End Function

        Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

#End Region

#Region " Internal Methods "

        Friend Sub Clean(ByVal pal As QueryPalette, ByVal bounds As IDictionary(Of String, ViewBoundsColumn), ByVal design As IDictionary(Of String, ViewDesignColumn))
            For Each condition As ViewCondition In Items
                condition.Clean(pal, bounds, design)
            Next
        End Sub

        Friend Function Clone() As ViewConditionCollection
            Dim copy As New ViewConditionCollection()
            For Each condition As ViewCondition In Items
                copy.Add(condition.Clone())
            Next
            Return copy
        End Function

        ''' <summary>
        ''' Sums each child's own count, so a disabled child adds zero.
        ''' </summary>
        Friend Function GetActiveFilterCount() As Integer
            Dim total As Integer = 0
            For Each condition As ViewCondition In Items
                total += condition.GetActiveFilterCount()
            Next
            Return total
        End Function

        Friend Function HasActiveFilters() As Boolean
            For Each condition As ViewCondition In Items
                If condition.HasActiveFilters() Then Return True
            Next
            Return False
        End Function

#End Region

#Region " Private Members "

#Region " Properties "

        ''' <summary>
        ''' The only serialized member, so this list is the whole serialized content of the
        ''' collection.
        ''' </summary>
        <System.Runtime.Serialization.DataMemberAttribute()>
        Private Property Items() As List(Of ViewCondition)

#End Region

#End Region

    End Class

#End Region

End Namespace
