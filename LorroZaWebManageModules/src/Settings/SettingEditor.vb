' Editor settings decoded from a setting's UI settings JSON: the base class holds arbiter, layout,
' model and size strings, and the generic variant adds typed constraints.
Imports LorroZa.Web.UI.FeatureSets.Editors

Namespace Settings
  Public Class SettingEditor(Of T As {SettingConstraint, New})
    Inherits SettingEditor

    Public Property Constraints As T

  End Class

  Public Class SettingEditor
    Implements ISettingEditor

    Public Property Arbiter As String Implements ISettingEditor.Arbiter
    Public Property Height As String Implements ISettingEditor.Height
    Public Property Layout As String Implements ISettingEditor.Layout
    Public Property Model As String Implements ISettingEditor.Model
    Public Property Width As String Implements ISettingEditor.Width
  End Class
End Namespace
