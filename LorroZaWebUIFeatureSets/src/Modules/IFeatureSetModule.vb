' Contract for a module with one handler for each FeatureSetEngineEventType value. Whole-run and
' phase boundary handlers take FeatureSetEngineEventArgs, per-feature handlers take
' FeatureEventArgs, and the per-editor handler takes EditorEventArgs. AllowModuleExecution takes
' engine arguments and returns a Boolean deciding whether the module takes part.
Namespace Modules
  Public Interface IFeatureSetModule

#Region "Processor"

    Sub OnStart(args As FeatureSetEngineEventArgs)

    Sub OnPrepareFeaturesStart(args As FeatureSetEngineEventArgs)
    Sub OnPrepareFeature(args As FeatureEventArgs)
    Sub OnPrepareFeaturesEnd(args As FeatureSetEngineEventArgs)

    Sub OnProcessFeaturesStart(args As FeatureSetEngineEventArgs)
    Sub OnProcessFeature(args As FeatureEventArgs)
    Sub OnProcessFeaturesEnd(args As FeatureSetEngineEventArgs)

    Sub OnPrepareEditorsStart(args As FeatureSetEngineEventArgs)
    Sub OnPrepareEditor(args As EditorEventArgs)
    Sub OnPrepareEditorsEnd(args As FeatureSetEngineEventArgs)

    Sub OnEnd(args As FeatureSetEngineEventArgs)

    Function AllowModuleExecution(args As FeatureSetEngineEventArgs) As Boolean

#End Region

  End Interface
End Namespace
