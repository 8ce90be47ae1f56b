' A serializable column reference for a chart's plotted values that pairs the column with an
' aggregate function and an optional display name. Only the aggregate's Id is serialized. Clean
' resolves the function object from that Id against ScalarType, reports functions that cannot be
' resolved on the chart, and normalizes the custom name. The shown name defaults to the
' aggregate's formatting of the base name. ResultTransformer uses Name, SeriesType and the
' aggregate's return type when it builds series.
Imports LorroZa.Core.Queries
Imports System.Runtime.Serialization

Namespace Charts

    <DataContract([Namespace]:="http://schemas.vendor.example/v6.0.0/canvas")>
    Public NotInheritable Class ValueField
        Inherits ColumnRef

        'For serialization
        <DataMember(Order:=1)>
        Public Property AggregateFunctionId As String

        ''' <summary>
        ''' When Nothing, the series uses the chart's type.
        ''' </summary>
        <DataMember(Order:=2, EmitDefaultValue:=False)>
        Public Property SeriesType As SeriesType?

        <DataMember(Order:=3, EmitDefaultValue:=False)>
        Public Property CustomName As String

        'For use
        Public Property AggregateFunction As QueryFunction
            Set(value As QueryFunction)
                ' Keeps AggregateFunctionId in step with the object, so clearing one clears both.
                If value Is Nothing Then
                    _aggregateFunc = Nothing
                    AggregateFunctionId = Nothing
                    Return
                End If
                _aggregateFunc = value
                AggregateFunctionId = value.Id
            End Set
            Get
                ' An Id without a resolved function, as after deserialization and before Clean,
                ' throws instead of returning a silent Nothing.
                If _aggregateFunc Is Nothing AndAlso AggregateFunctionId IsNot Nothing Then Throw New InvalidOperationException("Aggregate Function has not been assigned!")
                Return _aggregateFunc
            End Get
        End Property
        Private _aggregateFunc As QueryFunction

        ''' <summary>
        ''' Setting a blank name or one equal to DefaultName stores Nothing, so CustomName holds
        ''' only a differing name and the shown name follows later aggregate changes.
        ''' </summary>
        Public Overloads Property Name As String
            Get
                If Not String.IsNullOrWhiteSpace(CustomName) Then Return CustomName
                Return Me.DefaultName
            End Get
            Set(value As String)
                If String.IsNullOrWhiteSpace(value) OrElse value.Equals(Me.DefaultName) Then
                    Me.CustomName = Nothing
                Else
                    Me.CustomName = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Reads AggregateFunction, so it throws in the same unresolved state.
        ''' </summary>
        Public Overloads Overrides ReadOnly Property DefaultName As String
            Get
                If Me.AggregateFunction IsNot Nothing Then
                    Return Me.AggregateFunction.FormatName(MyBase.DefaultName)
                Else
                    Return MyBase.DefaultName
                End If
            End Get
        End Property

        ''' <summary>
        ''' Aggregates are matched against the scalar function's return type when one is set, else
        ''' against the column's TargetType.
        ''' </summary>
        Protected ReadOnly Property ScalarType As Type
            Get
                If Me.ScalarFunction IsNot Nothing AndAlso Me.ScalarFunction.ReturnType IsNot Nothing Then Return Me.ScalarFunction.ReturnType
                Return Me.TargetType
            End Get
        End Property

        Public Sub New()
        End Sub

        Public Sub New(ByVal id As Guid)
            MyBase.New(id)
        End Sub

        Public Sub New(ByVal col As QueryColumn)
            MyBase.New(col)
            ' A new field over a column starts as a count.
            Me.AggregateFunction = Me.GetAggregateFunction("count")
        End Sub

        Public Function GetAggregateFunction(ByVal id As String) As QueryFunction
            Return QueryFunction.GetFunction(id, QueryFunctionType.Aggregate, Me.ScalarType, False)
        End Function

        ''' <summary>
        ''' Gets all aggregate functions compatable with this column type.
        ''' </summary>
        Public Function GetAggregateFunctions() As IEnumerable(Of QueryFunction)
            Return QueryFunction.GetFunctions(QueryFunctionType.Aggregate, Me.ScalarType)
        End Function

        ''' <summary>
        ''' The aggregate is resolved before Name is reassigned because DefaultName depends on it,
        ''' and reassigning drops a custom name that now equals the default. An unknown function id
        ''' records an error but still returns True, and assigning Nothing also clears
        ''' AggregateFunctionId.
        ''' </summary>
        Friend Overrides Function Clean(ByVal chart As ChartElement, ByVal pal As QueryPalette) As Boolean
            If Not MyBase.Clean(chart, pal) Then
                chart.AddError(Me.ID, "Invalid Value Field.")
                Return False
            End If

            ' A missing id falls back to count.
            Dim funcId As String = If(Me.AggregateFunctionId, "count")
            Dim func As QueryFunction = GetAggregateFunction(funcId)
            'If there is no description then there is no or an invalid function.
            If func Is Nothing Then chart.AddError(Me.ID, "Aggregate Function '" & funcId & "' not found or supported by '" & Me.Column.Name & "'.")
            Me.AggregateFunction = func
            Me.Name = Me.CustomName
            Return True
        End Function

        <CollectionDataContract([Namespace]:="http://schemas.vendor.example/v6.0.0/canvas")>
        Public NotInheritable Class Collection
            Inherits ColumnRefCollection(Of ValueField)
        End Class
    End Class
End Namespace
