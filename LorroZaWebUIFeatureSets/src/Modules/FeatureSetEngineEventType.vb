' Declares Start, then start, per-item and end events for preparing features, processing features
' and preparing editors, then End.
Namespace Modules
  Public Enum FeatureSetEngineEventType
    Start

    PrepareFeaturesStart
    PrepareFeatures
    PrepareFeaturesEnd

    ProcessFeaturesStart
    ProcessFeatures
    ProcessFeaturesEnd

    PrepareEditorsStart
    PrepareEditor
    PrepareEditorsEnd

    [End]
  End Enum
End Namespace
