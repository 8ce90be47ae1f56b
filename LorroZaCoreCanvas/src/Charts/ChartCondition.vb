Imports LorroZa.Core.Queries
Imports System.Runtime.Serialization

Namespace Charts

    ''' <summary>
    ''' Serialized under the name "Condition", not the class name.
    ''' </summary>
    <DataContract([Namespace]:="http://schemas.vendor.example/v6.0.0/canvas", Name:="Condition")>
    Public NotInheritable Class ChartCondition
        Inherits CollectionItem

        <DataMember(Order:=1)>
        Public Property IsEnabled As Boolean = True

        <DataMember(Order:=2)>
        Public Property [Operator] As LogicalOperator = LogicalOperator.[And]

        <DataMember(Order:=3)>
        Public Property Filters As ChartFilterCollection = New ChartFilterCollection()

        <DataMember(Order:=4)>
        Public Property Conditions As ChartConditionCollection = New ChartConditionCollection()


        Public Sub New()
        End Sub

        Public Sub New(ByVal id As Guid)
            MyBase.New(id)
        End Sub


        ''' <summary>
        ''' Clears all filters, groups and conditions.
        ''' </summary>
        Public Sub Clear()
            ' IsEnabled and Operator are kept, so IsEmpty can still be False after Clear.
            Me.Filters.Clear()
            Me.Conditions.Clear()
        End Sub

        ''' <summary>
        ''' Indicates whether or not this condition is empty.
        ''' </summary>
        Public Function IsEmpty() As Boolean
            ' True only when the condition matches a new instance: no children, enabled, and the
            ' And operator.
            Return Me.Filters.Count = 0 AndAlso Me.Conditions.Count = 0 AndAlso Me.IsEnabled AndAlso Me.[Operator] = LogicalOperator.[And]
        End Function

        ''' <summary>
        ''' Updates the conditions for the given chart.
        ''' </summary>
        Friend Sub Clean(chart As ChartElement, pal As QueryPalette)

            ' Nested conditions are cleaned through their collection, so the whole tree is
            ' updated.
            Me.Filters.Clean(chart, pal)
            Me.Conditions.Clean(chart, pal)

        End Sub


        'For server-side filtering.
        'Indicates if this condition contains any active filters.
        Friend Function HasActiveFilters() As Boolean
            ' A disabled condition counts as having no active filters, whatever its children hold.
            If Me.IsEnabled Then
                If Me.Filters.HasActiveFilters() Then Return True
                If Me.Conditions.HasActiveFilters() Then Return True
            End If
            Return False
        End Function

        'For server-side filtering.
        'Convert this condition to a filter.
        Friend Function ToFilter() As FilterExpression
            ' IsEnabled is not checked here. Nested conditions are gated by HasActiveFilters, and
            ' inactive filters are skipped.
            Dim composite As CompositeFilter = New CompositeFilter(Me.[Operator])

            'Iterate thru all in scope filters
            For Each filter As ChartFilter In Me.Filters
                If filter.IsActive Then composite.Filters.Add(filter.ToFilter())
            Next

            'Iterate thru all filter groups
            For Each condition As ChartCondition In Me.Conditions
                If condition.HasActiveFilters() Then composite.Filters.Add(condition.ToFilter())
            Next

            Return composite
        End Function

    End Class
End Namespace
