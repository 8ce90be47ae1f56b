' Setting editor whose UI settings supply the selectable key/value options.
Imports LorroZa.Web.UI.FeatureSets.Editors

Namespace Settings
  Public Class ListSettingEditor
    Inherits SettingEditor


    Public Property Items As New List(Of KeyValuePair(Of String, String))
  End Class
End Namespace
