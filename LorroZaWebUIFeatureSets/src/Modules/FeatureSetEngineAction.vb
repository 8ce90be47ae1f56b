' Lists four engine actions: Load, Save, Commit and Refresh.
Namespace Modules
  Public Enum FeatureSetEngineAction
    Load
    Save
    Commit
    Refresh
  End Enum
End Namespace
