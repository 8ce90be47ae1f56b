' Edits one chart value field. Load copies the target ValueField's name, aggregate function id and
' series type into editable properties, and Save writes them back. On save, a missing aggregate id
' becomes "count" and the display name is looked up in the column's aggregate function list.
' Validate warns when the chosen aggregate function does not support the type the field produces.
' That type is the return type of the feature set's scalar function feature when it gives one,
' else the column's data type.
Imports Sydatra.Client
Imports LorroZa.Services.Queries
Imports LorroZa.Web.UI.Canvas.Design
Imports LorroZa.Web.UI.Canvas.Elements.Charts.Editors
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Charts

    <ResourceAssignment(GetType(CanvasRx), "ChartValueField")>
    Public Class ValueFieldGeneralFeature
        Inherits FieldFeatureBase(Of ValueField)
        Public Sub New(parent As TargetContext)
            MyBase.New(parent)
        End Sub

        <StringEditor>
        Public Property Name As String

        <SeriesTypeEditor>
        Public Property SeriesType As String
        Public Property AggregateFunctionID As String

        Public Overrides Sub Load()
            Name = Target.Name
            AggregateFunctionID = Target.AggregateFunctionId
            SeriesType = Target.SeriesType
        End Sub

        Public Overrides Sub Save()
            Target.Name = Name
            ' Only Nothing is replaced, so an empty string is kept. The property is set before the
            ' name lookup below, so GetAggregateFunctionName searches for "count".
            AggregateFunctionID = If(AggregateFunctionID, "count")
            Target.AggregateFunctionId = AggregateFunctionID
            ' Stored alongside the id; it is empty when Column is Nothing or no function has this
            ' id.
            Target.AggregateFunctionName = GetAggregateFunctionName()
            Target.SeriesType = SeriesType
        End Sub

        Public Function GetColumnInfo() As ColumnInfoDTO
            Return Column
        End Function

        Public Overrides Sub Validate()
            ' With no column info there is nothing to check against, so no warning is raised.
            If Column IsNot Nothing Then
                If Not IsAggregateFunctionValid() Then
                    Errors.AddWarning("AggregateFunctionID", String.Format("The '{0}' function is not compatible with the currently selected transformation function.", GetAggregateFunctionName()), Nothing)
                End If
            End If
        End Sub

        Private Function GetScalarReturnType() As String
            Dim ScalarFeature = FeatureSet.GetFeature(Of FieldScalarFunctionFeature)()
            Dim returnType As String = Nothing
            If ScalarFeature IsNot Nothing Then
                returnType = ScalarFeature.GetFunctionReturnType()
            End If

            ' Falls back to the column's data type both when the scalar feature is absent and when
            ' it returns Nothing.
            Return If(returnType, Column.DataType)
        End Function

        ''' <summary>
        ''' Only the first function whose id matches is checked. An id that matches none of the
        ''' column's functions leaves isValid False, so an unknown id also triggers the warning.
        ''' </summary>
        Private Function IsAggregateFunctionValid() As Boolean
            Dim returnType As String = GetScalarReturnType()
            Dim isValid As Boolean = False

            For Each AggregateFunction As FunctionDTO In Column.AggregateFunctions
                If AggregateFunction.Id = AggregateFunctionID Then
                    isValid = AggregateFunction.SupportedTypes.Contains(returnType)
                    Exit For
                End If
            Next

            Return isValid
        End Function

        ''' <summary>
        ''' Returns "" for a missing column or an unmatched id. The loop does not stop early, so
        ''' with duplicate ids the last match's name wins.
        ''' </summary>
        Private Function GetAggregateFunctionName() As String
            Dim AggregateFunctionName As String = ""
            If Column Is Nothing Then Return AggregateFunctionName
            For Each AggregateFunction As FunctionDTO In Column.AggregateFunctions
                If AggregateFunction.Id = AggregateFunctionID Then
                    AggregateFunctionName = AggregateFunction.Name
                End If
            Next

            Return AggregateFunctionName
        End Function

    End Class

    Public Class ValueField
        Inherits Field

        Public Sub New()
            MyBase.New()
        End Sub
        Public Property AggregateFunctionId As String
        Public Property AggregateFunctionName As String
        Public Property SeriesType As String

    End Class

End Namespace
