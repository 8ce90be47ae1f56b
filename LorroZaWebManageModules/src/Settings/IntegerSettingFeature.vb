' Edits an integer setting: Load parses the stored string, Validate checks Value against the range
' constraints decoded from the setting's UI settings, and Save writes Value back as text.
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers

Namespace Settings
  <MapErrorCodes(1)>
  <MacroEditor(Script:="PD.Manage.Modules.IntegerSettingFeature", PrimaryValue:="Value")>
  Public Class IntegerSettingFeature
    Inherits SettingFeatureBase(Of IntegerSettingUIO, IntegerSettingEditor)

    Public Sub New(context As TargetContext)
      MyBase.New(context)
    End Sub

    Public Property Value As Integer

    Public Overrides Sub Load()
      MyBase.Load()

      ' CInt throws InvalidCastException when the stored text is not numeric.
      Value = CInt(Target.StringValue)
    End Sub

    Public Overrides Sub Save()
      Target.StringValue = Value.ToString()
    End Sub

    Public Overrides Sub Validate()
      ' No check runs when UI settings are blank or hold no constraints; otherwise a setting named
      ' "PageSize" with Min 1 and Max 50 that fails IsWithinRange gets the error "PageSize must be
      ' between 1 and 50."
      If Editor IsNot Nothing AndAlso Editor.Constraints IsNot Nothing AndAlso Not Editor.Constraints.IsWithinRange(Value) Then
        Errors.CreateError(NameOf(Value), $"{Target.Name} must be between {Editor.Constraints.Min} and {Editor.Constraints.Max}.")
      End If
    End Sub
  End Class

  Public Class IntegerSettingUIO
    Inherits SettingUIO

    Public Property Value As Integer
  End Class
End Namespace
