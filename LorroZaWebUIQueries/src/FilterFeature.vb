' Base feature for filter editors. It exposes the query settings stored in the arbiter attributes
' and the FilterInfo metadata, and it works out the filter's effective .NET type. That type is the
' return type of the chosen scalar function when one is set, and otherwise the filter's own data
' type. FilterInfo must be assigned before EffectiveDataType is read.
Imports Newtonsoft.Json
Imports LorroZa.Services.Queries
Imports LorroZa.Web.UI.FeatureSets

Public Class FilterFeature
    Inherits Feature(Of FilterUIO)

    Public Sub New(parent As FeatureSets.TargetContext)
        MyBase.New(parent)
    End Sub

    Private _effectiveDataType As Type = Nothing

    <JsonIgnore>
    Public ReadOnly Property QuerySettings As QuerySettings
        Get
            Return Arbiter.Attributes.GetValue(Of QuerySettings)("querySettings")
        End Get
    End Property

    <JsonIgnore>
    Public Property FilterInfo As FilterInfoDTO

    <JsonIgnore>
    Public ReadOnly Property EffectiveDataType As Type
        Get
            ' The type is recomputed on every read, so a change of scalar function shows at once.
            EnsureEffectiveDataType()

            Return _effectiveDataType
        End Get
    End Property

    Private Sub EnsureEffectiveDataType()
        If Target.ScalarFunctionId IsNot Nothing Then
            _effectiveDataType = GetScalarFunctionDataType(Target.ScalarFunctionId)
        Else
            _effectiveDataType = Type.GetType(FilterInfo.DataType)
        End If
    End Sub

    Private Function GetScalarFunctionDataType(id As String) As Type
        Dim dataType As Type = Nothing

        For Each sf In FilterInfo.ScalarFunctions
            If sf.Id = id Then
                ' There is no early exit, so the last matching id wins. With no match, or a type
                ' name Type.GetType cannot resolve, the result is Nothing.
                dataType = Type.GetType((sf.ReturnType))
            End If
        Next

        Return dataType
    End Function

End Class

Public Class QuerySettings
    Public Property Anchor As AnchorDTO
    Public Property TemplateId As Integer
End Class
