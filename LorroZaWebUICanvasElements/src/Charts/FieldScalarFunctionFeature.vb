' Lets the user pick a scalar function for a chart field from the functions its column offers.
' Load copies the target's function id; Save writes the id back along with the matching function's
' name, looked up in the column metadata. The feature loads only when column metadata exists and
' lists at least one function.
Imports System.Xml.Serialization
Imports Newtonsoft.Json
Imports LorroZa.Services.Queries
Imports Sydatra.Services

Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Charts
    <MacroEditor()>
    <ResourceAssignment(GetType(CanvasRx), "ChartScalar")>
    Public Class FieldScalarFunctionFeature
        Inherits FieldFeatureBase(Of Field)

#Region " Public Properties "

        Public Property ScalarFunctionID As String

#End Region

#Region " Constructors "

        Public Sub New(ByVal parent As TargetContext)

            MyBase.new(parent)
        End Sub

#End Region

#Region " Methods "

        Public Overrides Sub Load()

            ScalarFunctionID = Target.ScalarFunctionId

        End Sub

        Public Overrides Sub Save()

            Target.ScalarFunctionId = ScalarFunctionID
            ' The name is resolved from the current id, so an id that no listed function has
            ' stores a Nothing name.
            Target.ScalarFunctionName = GetFunctionName()

        End Sub

        Public Overrides Function MeetsLoadConditions() As Boolean

            Return Not Column Is Nothing AndAlso Column.ScalarFunctions.Count > 0
        End Function

        Public Function GetColumnInfo() As ColumnInfoDTO
            Return Column
        End Function

        ''' <summary>
        ''' Linear search by id over the column's functions; returns Nothing when none matches.
        ''' Column must be non-null here.
        ''' </summary>
        Public Function GetFunctionReturnType() As String

            For Each item In Column.ScalarFunctions

                If item.Id = ScalarFunctionID Then

                    Return item.ReturnType
                End If
            Next

            Return Nothing

        End Function

        ''' <summary>
        ''' Same search as GetFunctionReturnType but yields the name; Column must be non-null, as
        ''' MeetsLoadConditions ensures before loading.
        ''' </summary>
        Private Function GetFunctionName() As String

            For Each item In Column.ScalarFunctions

                If item.Id = ScalarFunctionID Then

                    Return item.Name
                End If
            Next

            Return Nothing

        End Function

#End Region

    End Class
End Namespace
