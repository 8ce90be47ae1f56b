Imports System.Runtime.Serialization
Imports LorroZa.Services.Queries

Namespace Canvas.Charts

    ''' <summary>
    ''' A chart element as the server's chart mapping fills it and the canvas designer edits it.
    ''' Data is sent to clients only.
    ''' </summary>
    <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", Name:="Chart")>
    Public NotInheritable Class ChartDTO
        Inherits CachedElementDTO

        ''' <summary>
        ''' The series type in lower case, e.g. "column"; blank means not set.
        ''' </summary>
        <DataMember()>
        Public Property SeriesType As String

        <DataMember()>
        Public Property TemplateId As Integer

        <DataMember()>
        Public Property Anchor As AnchorDTO

        ''' <summary>
        ''' Nothing when the chart has no filter.
        ''' </summary>
        <DataMember()>
        Public Property Condition As ConditionDTO

        ''' <summary>
        ''' The initializer runs only when New is called. DataContractSerializer skips it, so after
        ''' deserializing a message that omits this member the list is Nothing. The same holds for
        ''' LegendFields and ValueFields.
        ''' </summary>
        <DataMember()>
        Public Property CategoryFields As New List(Of CategoryFieldDTO)

        <DataMember()>
        Public Property LegendFields As New List(Of LegendFieldDTO)

        <DataMember()>
        Public Property ValueFields As New List(Of ValueFieldDTO)

        <DataMember()>
        Public Property EnforceSecurity As Boolean

        ''' <summary>
        ''' Unlike the three field lists, this member has no initializer, so it stays Nothing until
        ''' something assigns it.
        ''' </summary>
        <DataMember()>
        Public Property Data As ChartDataDTO

        <DataMember()>
        Public Property Context As ElementContextDTO

    End Class

    ''' <summary>
    ''' Has the same seven members as LegendFieldDTO but its own contract Name, so the two serialize
    ''' as distinct types and one cannot be read as the other.
    ''' </summary>
    <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", Name:="CategoryField")>
    Public NotInheritable Class CategoryFieldDTO
        <DataMember()> Public Property Id As Guid
        <DataMember()> Public Property ColumnId As String
        <DataMember()> Public Property ColumnName As String
        <DataMember()> Public Property ScalarFunctionId As String
        <DataMember()> Public Property ScalarFunctionName As String
        <DataMember()> Public Property NullValue As String
        ''' <summary>
        ''' Defaults to False whenever it is unset or omitted from the message.
        ''' </summary>
        <DataMember()> Public Property SortAscending As Boolean
    End Class

    <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", Name:="LegendField")>
    Public NotInheritable Class LegendFieldDTO
        <DataMember()> Public Property Id As Guid
        <DataMember()> Public Property ColumnId As String
        <DataMember()> Public Property ColumnName As String
        <DataMember()> Public Property ScalarFunctionId As String
        <DataMember()> Public Property ScalarFunctionName As String
        <DataMember()> Public Property NullValue As String
        <DataMember()> Public Property SortAscending As Boolean
    End Class

    ''' <summary>
    ''' Unlike the category and legend fields, this one has a Name and an aggregate function, and it
    ''' has no NullValue or SortAscending.
    ''' </summary>
    <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", Name:="ValueField")>
    Public NotInheritable Class ValueFieldDTO
        <DataMember()> Public Property Id As Guid
        <DataMember()> Public Property Name As String
        <DataMember()> Public Property ColumnId As String
        <DataMember()> Public Property ColumnName As String
        <DataMember()> Public Property ScalarFunctionId As String
        <DataMember()> Public Property ScalarFunctionName As String
        <DataMember()> Public Property AggregateFunctionId As String
        <DataMember()> Public Property AggregateFunctionName As String
        ''' <summary>
        ''' This is separate from ChartDTO.SeriesType, so each value field carries its own setting.
        ''' </summary>
        <DataMember()> Public Property SeriesType As String
    End Class

    <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", Name:="ChartData")>
    Public NotInheritable Class ChartDataDTO

        ''' <summary>
        ''' Both bounds are nullable, so either can be absent rather than zero.
        ''' </summary>
        <DataMember()> Public Property MinValue As Decimal?
        <DataMember()> Public Property MaxValue As Decimal?
        ''' <summary>
        ''' As with ChartDTO's field lists, deserialization skips these initializers, so an omitted
        ''' list arrives as Nothing.
        ''' </summary>
        <DataMember()> Public Property Categories As New List(Of ChartCategoryDTO)
        <DataMember()> Public Property Series As New List(Of ChartSeriesDTO)

        ''' <summary>
        ''' The values of one category or series, in category order.
        ''' </summary>
        <CollectionDataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", ItemName:="Value")>
        Public NotInheritable Class Values
            Inherits List(Of Object)

            ''' <summary>
            ''' Declaring the IEnumerable overload removes the implicit parameterless constructor.
            ''' This empty one keeps New() and deserialization working.
            ''' </summary>
            Public Sub New()
            End Sub

            ''' <summary>
            ''' List copies the given items into the new collection. Passing Nothing throws
            ''' ArgumentNullException.
            ''' </summary>
            Public Sub New(items As IEnumerable(Of Object))
                MyBase.New(items)
            End Sub
        End Class

    End Class

    <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", Name:="ChartCategory")>
    Public NotInheritable Class ChartCategoryDTO
        ''' <summary>
        ''' The items are typed Object, so DataContractSerializer writes each Value element with its
        ''' runtime type. That type must be one the serializer knows.
        ''' </summary>
        <DataMember()> Public Property Data As ChartDataDTO.Values
        <DataMember()> Public Property Format As String
        <DataMember()> Public Property IsDate As Boolean
    End Class

    <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", Name:="ChartSeries")>
    Public NotInheritable Class ChartSeriesDTO
        ''' <summary>
        ''' The members are the same as ChartCategoryDTO's, plus Name and Type.
        ''' </summary>
        <DataMember()> Public Property Name As String
        <DataMember()> Public Property Type As String
        <DataMember()> Public Property Data As ChartDataDTO.Values
        <DataMember()> Public Property Format As String
        <DataMember()> Public Property IsDate As Boolean
    End Class

End Namespace
