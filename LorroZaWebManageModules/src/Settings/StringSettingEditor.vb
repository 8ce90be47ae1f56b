' Setting editor whose decoded UI settings carry string constraints.
Imports LorroZa.Web.UI.FeatureSets.Editors

Namespace Settings
  Public Class StringSettingEditor
    Inherits SettingEditor(Of StringSettingConstraint)

  End Class
End Namespace
