' Fetches filter metadata once per feature-set run and hands the same object to each filter
' feature. When preparation starts, it builds a request from the query settings stored on the
' arbiter and from the target FilterUIO, then calls the query service and caches the result. Each
' prepared feature gets that cached reference, and so does every listed feature again after
' processing. Features that are not FilterFeature are skipped.
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Modules
Imports LorroZa.Services.Queries

Public Class FilterModule
    Inherits FeatureSetModule

    ''' <summary>
    ''' Shared by all features of one run and replaced at each OnPrepareFeaturesStart.
    ''' </summary>
    Private Property FilterInfo As FilterInfoDTO

    Public Overrides Sub OnPrepareFeaturesStart(args As FeatureSetEngineEventArgs)
        MyBase.OnPrepareFeaturesStart(args)
        Me.FilterInfo = GetFilterInfo(args.Current, args.Context.Arbiter)
    End Sub

    Public Overrides Sub OnPrepareFeature(args As FeatureEventArgs)
        MyBase.OnPrepareFeature(args)
        SetFeatureFilterInfo(args.Feature)
    End Sub

    Public Overrides Sub OnProcessFeaturesEnd(args As FeatureSetEngineEventArgs)
        MyBase.OnProcessFeaturesEnd(args)
        ' Pushes the cached info to every feature in the set's list once processing ends.
        For Each f As IFeature In args.Context.FeatureSet.GetFeatureList()
            SetFeatureFilterInfo(f)
        Next
    End Sub

    Private Sub SetFeatureFilterInfo(feature As IFeature)
        Dim filterFeature As FilterFeature = TryCast(feature, FilterFeature)
        If filterFeature IsNot Nothing Then
            filterFeature.FilterInfo = Me.FilterInfo
        End If
    End Sub

    Private Function GetFilterInfo(target As FilterUIO, arbiter As IArbiter) As FilterInfoDTO
        ' Expects a QuerySettings value under the "querySettings" attribute; its anchor and
        ' template id scope the request.
        Dim qs As QuerySettings = arbiter.Attributes.GetValue(Of QuerySettings)("querySettings")
        Dim client As New QueryServiceClient()
        Dim req As New FilterInfoRequest With {
            .Anchor = qs.Anchor,
            .AutoValueId = target.AutoValueId,
            .ColumnId = target.ColumnId,
            .ScalarFunctionId = target.ScalarFunctionId,
            .TemplateId = qs.TemplateId
        }
        ' Called through the IQueryService interface; only the response's Data is kept.
        Return DirectCast(client, IQueryService).GetFilterInfo(req).Data
    End Function
End Class
