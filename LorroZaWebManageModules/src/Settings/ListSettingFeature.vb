' Edits a setting chosen from a list: the stored string is the selected value, and the options
' come from the editor decoded from the setting's UI settings.
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors

Namespace Settings
  <MacroEditor(Script:="PD.Manage.Modules.ListSettingFeature", PrimaryValue:="Value")>
  Public Class ListSettingFeature
    Inherits SettingFeatureBase(Of ListSettingUIO, ListSettingEditor)

    Public Sub New(context As TargetContext)
      MyBase.New(context)
    End Sub

    Public Property Value As String

    Public Property Values As New List(Of KeyValuePair(Of String, String))

    Public Overrides Sub Load()
      MyBase.Load()

      Me.Value = Target.StringValue
      ' Each load replaces the initial empty list with the editor's Items.
      Me.Values = Editor.Items
    End Sub

    Public Overrides Sub Save()
      Target.StringValue = Value
    End Sub
  End Class

  Public Class ListSettingUIO
    Inherits SettingUIO

    Public Property Value As Integer
  End Class
End Namespace
