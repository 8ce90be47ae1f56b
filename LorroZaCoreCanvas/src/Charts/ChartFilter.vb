' Holds the filter part of a chart. ChartFilterCollection holds ChartFilter items bound to
' columns, ChartConditionCollection holds conditions, and both report whether any filter is
' active. A ChartFilter takes its operator list from an auto value, a scalar function or its
' column, in that order, and becomes a FilterExpression through Column.CreateFilter. A
' deserialized filter carries only AutoValueId, so Clean must run before AutoValue, GetOperators
' or ToFilter are used; Clean turns the id into an AutoValueInfo and reports each problem to the
' chart through AddError.
Imports System.Linq.Expressions
Imports System.Runtime.Serialization
Imports Sydatra.Data.Entities
Imports Sydatra.Core.Security
Imports LorroZa.Core.Queries

Namespace Charts

    '------------------------------------------------------------------------------------------------------------------------
    ' CONDITION COLLECTION
    '------------------------------------------------------------------------------------------------------------------------

    ''' <summary>
    ''' A list of conditions. Conditions are how charts establish complex filter trees.
    ''' </summary>
    <CollectionDataContract(Namespace:=CanvasElement.CanvasNS)>
    Public NotInheritable Class ChartConditionCollection : Inherits List(Of ChartCondition)

#Region " METHODS "

        ''' <summary>
        ''' Passes the chart and palette to every condition in list order; an empty list does
        ''' nothing.
        ''' </summary>
        Friend Sub Clean(chart As ChartElement, pal As QueryPalette)
            For Each cond In Me
                cond.Clean(chart, pal)
            Next
        End Sub

        ''' <summary>
        ''' Stops at the first condition that reports an active filter; an empty list gives False.
        ''' </summary>
        Friend Function HasActiveFilters() As Boolean

            For Each cond In Me
                If cond.HasActiveFilters() Then Return True
            Next

            Return False

        End Function

#End Region

    End Class


    '------------------------------------------------------------------------------------------------------------------------
    ' FILTER
    '------------------------------------------------------------------------------------------------------------------------

    ''' <summary>
    ''' Maintains the values that define the static part of a chart result's filter search condition.
    '''    A filter is a boolean condition against the results from the query. 
    '''    A filter also returns columns and they are appended to ORed columns.
    '''    The filters themself are ANDed.
    ''' The type of column and operatore determine what UI is shown in the \Web\Pages\Views\Canvas\Filter.cshtml.
    ''' </summary>
    <DataContract(Name:="Filter", Namespace:=CanvasElement.CanvasNS)>
    Public NotInheritable Class ChartFilter : Inherits ColumnRef

#Region " MEMBERS "

        ' proprties
        <DataMember(Order:=1)>
        Public Property IsEnabled As Boolean = True
        ''' <summary>
        ''' The default of Nothing makes IsActive read False until an operator is set.
        ''' </summary>
        <DataMember(Order:=2)>
        Public Property [Operator] As FilterOperator = Nothing
        ''' <summary>
        ''' Key of an auto value that replaces the literal Value. The AutoValue setter keeps it in
        ''' step, and it is left out of the serialized form when Nothing.
        ''' </summary>
        <DataMember(Order:=3, EmitDefaultValue:=False)>
        Public Property AutoValueId As String
        ''' <summary>
        ''' Literal operand, used by ToFilter only while no auto value is assigned.
        ''' </summary>
        <DataMember(Order:=4, EmitDefaultValue:=False)>
        Public Property Value As Object
        <DataMember(Order:=5, EmitDefaultValue:=False)>
        Public Property Verse As String

        ' objects
        Private _autoValue As AutoValueInfo

#End Region

#Region " PROPERTIES "

        ''' <summary>
        ''' The getter throws while AutoValueId is set but Clean has not yet resolved it, so an
        ''' early read fails rather than returning Nothing. The setter copies the object's Id into
        ''' AutoValueId, and assigning Nothing clears both.
        ''' </summary>
        Public Property AutoValue As AutoValueInfo
            Get
                If _autoValue Is Nothing AndAlso AutoValueId IsNot Nothing Then Throw New InvalidOperationException("Auto Value has not been assigned!")
                Return _autoValue
            End Get
            Set(value As AutoValueInfo)
                _autoValue = value
                If value Is Nothing Then
                    AutoValueId = Nothing
                Else
                    AutoValueId = value.Id
                End If
            End Set
        End Property

        ''' <summary>
        ''' True only when the filter is enabled and the operator converts to True, so a filter
        ''' still holding the default operator counts as inactive.
        ''' </summary>
        Friend ReadOnly Property IsActive As Boolean
            Get
                Return IsEnabled AndAlso [Operator]
            End Get
        End Property

        ''' <summary>
        ''' The target type comes from the column's FilterType.
        ''' </summary>
        Protected Overrides ReadOnly Property TargetType As Type
            Get
                Return Column.FilterType
            End Get
        End Property

#End Region

#Region " CONSTRUCTORS "

        Public Sub New()
        End Sub

        Public Sub New(id As Guid)
            MyBase.New(id)
        End Sub

        Public Sub New(col As QueryColumn)
            MyBase.New(col)
        End Sub

#End Region

#Region " METHODS "

        ''' <summary>
        ''' Starts from the column's operator flags. An auto value with its own operators wins;
        ''' otherwise a scalar function with operators does. Example: if both an auto value and a
        ''' function declare operators, the auto value's flags are used. Reading AutoValue throws if
        ''' Clean has not resolved AutoValueId.
        ''' </summary>
        Public Function GetOperators() As IEnumerable(Of OperatorInfo)

            ' filter overides for auto-values & functions
            Dim flags = Column.Operators
            If AutoValue IsNot Nothing AndAlso AutoValue.HasOperators Then
                flags = AutoValue.Operators.Value
            ElseIf [ScalarFunction] IsNot Nothing AndAlso [ScalarFunction].HasOperators Then
                flags = [ScalarFunction].Operators.Value
            End If

            Return OperatorInfo.GetOperators(flags)

        End Function

        ''' <summary>
        ''' When the column disallows filter functions, this throws or returns Nothing, depending on
        ''' throwOnError, before the base lookup runs.
        ''' </summary>
        Public Overrides Function GetScalarFunction(id As String, Optional throwOnError As Boolean = True) As QueryFunction
            If Not Column.IsFilterFunctionAllowed Then
                If throwOnError Then Throw New InvalidOperationException($"Functions not supported for '{Column.Name}' filters.")
                Return Nothing
            End If
            Return MyBase.GetScalarFunction(id, throwOnError)
        End Function

        ''' <summary>
        ''' Gives an empty sequence when the column disallows filter functions, in the same way as
        ''' GetScalarFunction.
        ''' </summary>
        Public Overrides Function GetScalarFunctions() As IEnumerable(Of QueryFunction)
            If Not Column.IsFilterFunctionAllowed Then
                Return Enumerable.Empty(Of QueryFunction)
            End If
            Return MyBase.GetScalarFunctions()
        End Function

        ''' <summary>
        ''' At the first failed check, records one error on the chart and returns False. A filter
        ''' without AutoValueId only needs the base check.
        ''' </summary>
        Friend Overrides Function Clean(chart As ChartElement, pal As QueryPalette) As Boolean

            If Not MyBase.Clean(chart, pal) Then
                chart.AddError(ID, "Invalid Filter.")
                Return False
            End If

            ' clean auto value
            If AutoValueId IsNot Nothing Then
                ' The column must support the id before the global lookup is tried, so the two
                ' failures produce different messages.
                If Not Column.HasAutoValue(AutoValueId) Then
                    chart.AddError(ID, $"Auto Value '{AutoValueId}' is not supported by '{Column.Name}'.")
                    Return False
                Else
                    ' False makes the lookup return Nothing instead of throwing, so a missing id
                    ' becomes a chart error.
                    Dim found = AutoValueInfo.GetAutoValue(AutoValueId, False)
                    If found Is Nothing Then
                        chart.AddError(ID, $"Auto Value '{AutoValueId}' is not found.")
                        Return False
                    Else
                        ' Assigning through the property also rewrites AutoValueId from the found
                        ' object.
                        Me.AutoValue = found
                    End If
                End If
            End If

            Return True

        End Function

        ''' <summary>
        ''' Combines the operator, the resolved operand and any scalar function into the column's
        ''' filter expression.
        ''' </summary>
        Friend Function ToFilter() As FilterExpression
            Return Column.CreateFilter([Operator], GetValue(), [ScalarFunction])
        End Function

        ''' <summary>
        ''' An assigned auto value overrides the literal Value, which is then ignored.
        ''' </summary>
        Private Function GetValue() As Object
            If AutoValue Is Nothing Then Return Value
            Return AutoValue.GetValue()
        End Function

#End Region

    End Class


    '------------------------------------------------------------------------------------------------------------------------
    ' FILTER COLLECTION
    '------------------------------------------------------------------------------------------------------------------------

    ''' <summary>
    ''' A list of filters
    ''' </summary>
    <CollectionDataContract(Namespace:=CanvasElement.CanvasNS)>
    Public NotInheritable Class ChartFilterCollection : Inherits ColumnRefCollection(Of ChartFilter)

#Region " METHODS "

        ''' <summary>
        ''' Checks IsActive, so disabled filters and filters without an operator are skipped; an
        ''' empty collection gives False.
        ''' </summary>
        Friend Function HasActiveFilters() As Boolean

            For Each filter As ChartFilter In Me
                If filter.IsActive Then Return True
            Next

            Return False

        End Function

#End Region

    End Class

End Namespace
