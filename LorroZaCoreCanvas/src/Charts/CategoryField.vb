' Describes a result column used to group chart values along the category axis. ResultTransformer
' sorts its distinct values by Direction and labels null values with NullValue, or "(null)" when
' NullValue is Nothing. Clean adds "Invalid Category Field." to the chart when the base column
' check fails, and the nested Collection holds the chart's category fields in order.
Imports LorroZa.Core.Queries
Imports System.Runtime.Serialization

Namespace Charts

    <DataContract([Namespace]:="http://schemas.vendor.example/v6.0.0/canvas")>
    Public NotInheritable Class CategoryField
        Inherits ColumnRef

        ''' <summary>
        ''' Descending sorts the distinct category values with a reversed comparer.
        ''' </summary>
        <DataMember(Order:=1)>
        Public Property Direction As OrderDirection = OrderDirection.Ascending

        ''' <summary>
        ''' Gets or sets a value which can be used to override NULL column values.
        ''' </summary>
        <DataMember(Order:=2)>
        Public Property NullValue As String

        Public Sub New()
        End Sub

        Public Sub New(ByVal id As Guid)
            MyBase.New(id)
        End Sub

        Public Sub New(ByVal col As QueryColumn)
            MyBase.New(col)
        End Sub

        Friend Overrides Function Clean(ByVal chart As ChartElement, ByVal pal As QueryPalette) As Boolean
            If Not MyBase.Clean(chart, pal) Then
                chart.AddError(Me.ID, "Invalid Category Field.")
                Return False
            End If
            Return True
        End Function

        <CollectionDataContract([Namespace]:="http://schemas.vendor.example/v6.0.0/canvas")>
        Public NotInheritable Class Collection
            Inherits ColumnRefCollection(Of CategoryField)
        End Class
    End Class
End Namespace
