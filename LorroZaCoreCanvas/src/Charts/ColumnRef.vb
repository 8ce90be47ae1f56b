Imports LorroZa.Core.Queries
Imports System.Globalization
Imports System.Runtime.Serialization

Namespace Charts

    ''' <summary>
    ''' A chart's reference to a palette column, with the scalar function applied to it. Only the
    ''' ids are serialized; Clean links them to the palette's column and function again.
    ''' </summary>
    <DataContract([Namespace]:="http://schemas.vendor.example/v6.0.0/canvas")>
    Public MustInherit Class ColumnRef
        Inherits CollectionItem

        <DataMember(Order:=1)>
        Public Property ColumnId As String

        <DataMember(Order:=2, EmitDefaultValue:=False)>
        Public Property ScalarFunctionId As String

        ''' <summary>
        ''' Set by Clean, or by the constructor that takes the column.
        ''' </summary>
        Public Property Column As QueryColumn

        Public Property ScalarFunction As QueryFunction
            Get
                ' After deserialization only the id is set, so Clean must resolve the function
                ' before it is read.
                If _scalarFunc Is Nothing AndAlso ScalarFunctionId IsNot Nothing Then Throw New InvalidOperationException("Scalar Function has not been assigned!")
                Return _scalarFunc
            End Get
            Set(value As QueryFunction)
                _scalarFunc = value
                ScalarFunctionId = value?.Id
            End Set
        End Property
        Private _scalarFunc As QueryFunction

        ''' <summary>
        ''' The index of this field's column in the chart's query results.
        ''' </summary>
        Friend Property ResultIndex As Integer

        Public Overridable ReadOnly Property DefaultName As String
            Get
                Return Column?.Name
            End Get
        End Property

        ''' <summary>
        ''' The type that the scalar functions must accept.
        ''' </summary>
        Protected Overridable ReadOnly Property TargetType As Type
            Get
                Return Column.ColumnType
            End Get
        End Property

        Protected Sub New()
        End Sub

        Protected Sub New(ByVal id As Guid)
            MyBase.New(id)
        End Sub

        Protected Sub New(ByVal col As QueryColumn)
            Me.Column = col
            Me.ColumnId = col.Id
        End Sub

        Public Overridable Function GetScalarFunction(ByVal id As String, Optional ByVal throwOnError As Boolean = True) As QueryFunction
            Return QueryFunction.GetFunction(id, QueryFunctionType.Scalar, Me.TargetType, throwOnError)
        End Function

        Public Overridable Function GetScalarFunctions() As IEnumerable(Of QueryFunction)
            Return QueryFunction.GetFunctions(QueryFunctionType.Scalar, Me.TargetType)
        End Function

        ''' <summary>
        ''' Links the column and the scalar function by their ids. False when either is not found;
        ''' the caller reports the error.
        ''' </summary>
        Friend Overridable Function Clean(ByVal chart As ChartElement, ByVal pal As QueryPalette) As Boolean
            Dim col As QueryColumn = If(String.IsNullOrWhiteSpace(Me.ColumnId), Nothing, pal(Me.ColumnId))
            If col Is Nothing Then Return False
            Me.Column = col

            If Me.ScalarFunctionId IsNot Nothing Then
                Dim func As QueryFunction = Me.GetScalarFunction(Me.ScalarFunctionId, False)
                If func Is Nothing Then Return False
                Me.ScalarFunction = func
            End If

            Return True
        End Function

        ''' <summary>
        ''' Converts a value of this column's results to the type that its function, else its
        ''' column, gives, so that the chart's format fits it.
        ''' </summary>
        Friend Function ConvertValue(ByVal value As Object) As Object
            Dim type As Type = If(Me.ScalarFunction?.ReturnType, Me.Column.ColumnType)
            If value Is Nothing OrElse type Is Nothing OrElse type.IsInstanceOfType(value) Then Return value
            Return System.Convert.ChangeType(value, type, CultureInfo.InvariantCulture)
        End Function

    End Class

    ''' <summary>
    ''' A list of column references.
    ''' </summary>
    <CollectionDataContract([Namespace]:="http://schemas.vendor.example/v6.0.0/canvas")>
    Public MustInherit Class ColumnRefCollection(Of T As ColumnRef)
        Inherits List(Of T)

        ''' <summary>
        ''' Every item is cleaned, in list order; each reports its own errors to the chart.
        ''' </summary>
        Friend Sub Clean(ByVal chart As ChartElement, ByVal pal As QueryPalette)
            For Each field As T In Me
                field.Clean(chart, pal)
            Next
        End Sub

    End Class

End Namespace
