Imports LorroZa.Web.UI.Canvas.Dynamics
Imports LorroZa.Web.UI.FeatureSets.Modules

Namespace Modules

    ''' <summary>
    ''' Runs the dynamics of the features that have them: on load each feature registers its
    ''' bindable properties and takes the saved bindings' types; on save the features write their
    ''' bindings back to the component.
    ''' </summary>
    Public Class DynamicsModule
        Inherits FeatureSetModule

        Public Overrides Sub OnPrepareFeature(args As FeatureEventArgs)
            MyBase.OnPrepareFeature(args)
            Dim feature = TryCast(args.Feature, IDynamicFeature)
            If feature Is Nothing Then Return
            feature.InitDynamics()
            If args.ExecutingAction = FeatureSetEngineAction.Load Then
                feature.LoadDynamics()
            Else
                feature.SaveDynamics()
            End If
        End Sub

    End Class

End Namespace
