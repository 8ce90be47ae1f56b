Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers


Namespace Settings
  ''' <summary>
  ''' Free-text setting, stored unchanged in StringValue.
  ''' </summary>
  <MapErrorCodes(1)>
  <MacroEditor(Script:="PD.Manage.Modules.StringSettingFeature", PrimaryValue:="Value")>
  Public Class StringSettingFeature
    Inherits SettingFeatureBase(Of StringSettingUIO, StringSettingEditor)

    Public Sub New(context As TargetContext)
      MyBase.New(context)
    End Sub

    Public Property Value As String

    ''' <summary>
    ''' The base load runs first, then StringValue is copied into Value as it is, with no parsing or
    ''' trimming.
    ''' </summary>
    Public Overrides Sub Load()
      MyBase.Load()

      Value = Target.StringValue
    End Sub

    ''' <summary>
    ''' Save writes Value straight back to the target's StringValue without calling the base save.
    ''' </summary>
    Public Overrides Sub Save()
      Target.StringValue = Value
    End Sub

    ''' <summary>
    ''' A failed check is recorded in Errors under the Value property's name, not thrown.
    ''' </summary>
    Public Overrides Sub Validate()
      ' Only checked when UiSettings supplies constraints. Without them any text is accepted.
      If Editor IsNot Nothing AndAlso Editor.Constraints IsNot Nothing AndAlso Not Editor.Constraints.IsWithinRange(Value) Then
        Errors.CreateError(NameOf(Value), $"{Target.Name} cannot exceed {Value.Length} characters in length.")
      End If
    End Sub
  End Class


  ''' <summary>
  ''' SettingArbiter can build this class from its TargetType name through Activator.CreateInstance,
  ''' which relies on the implicit parameterless constructor.
  ''' </summary>
  Public Class StringSettingUIO
    Inherits SettingUIO

    Public Property Value As String
  End Class
End Namespace
