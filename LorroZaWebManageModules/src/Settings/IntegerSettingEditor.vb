' Setting editor whose decoded UI settings carry integer range constraints.
Imports LorroZa.Web.UI.FeatureSets.Editors

Namespace Settings
  Public Class IntegerSettingEditor
    Inherits SettingEditor(Of IntegerSettingConstraint)

  End Class
End Namespace
