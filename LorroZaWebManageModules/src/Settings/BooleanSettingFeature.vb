' Edits a Boolean setting: Load parses the stored string into Value after the base class sets the
' label and read-only flag, and Save writes Value back as text.
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers

Namespace Settings
  <MapErrorCodes(1)>
  <MacroEditor(Script:="PD.Manage.Modules.BooleanSettingFeature", PrimaryValue:="Value")>
  Public Class BooleanSettingFeature
    Inherits SettingFeatureBase(Of BooleanSettingUIO, SettingEditor)

    Public Sub New(context As TargetContext)
      MyBase.New(context)
    End Sub

    Public Property Value As Boolean

    Public Overrides Sub Load()
      MyBase.Load()

      ' Uses VB's string-to-Boolean conversion; Save's ToString writes "True" or "False", which
      ' this line reads back unchanged.
      Value = CType(Target.StringValue, Boolean)
    End Sub

    Public Overrides Sub Save()
      Target.StringValue = Value.ToString()
    End Sub
  End Class

  Public Class BooleanSettingUIO
    Inherits SettingUIO

    Public Property Value As Boolean
  End Class
End Namespace
