' Edits a Hyperlink's label, enabled flag and click action. Load copies each value from Target
' into the matching property, the editor attributes choose how each one is shown, and Save copies
' the values back. RegisterDynamics adds Enabled and Label as client values after the base
' registrations.
Imports System.Linq.Expressions
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Common

  <ResourceAssignment(GetType(CanvasRx), "Hyperlink")>
  Public Class HyperlinkGeneralFeature
    Inherits ComponentFeatureBase(Of Hyperlink)

    Public Sub New(parent As TargetContext)
      MyBase.New(parent)
    End Sub

    <StringEditor(AllowDataTags:=True)>
    Public Property Label As String

    <BooleanEditor>
    Public Property Enabled As Boolean

    <MapErrorCodes(0)>
    <ActionEditor>
    Public Property OnClick As Action

    Public Overrides Sub Load()
      Label = Target.Label
      Enabled = Target.Enabled
      OnClick = Target.OnClick
    End Sub

    Public Overrides Sub Save()
      Target.Label = Label
      Target.Enabled = Enabled
      Target.OnClick = OnClick
    End Sub

    ''' <summary>
    ''' The base registrations run first. Each lambda picks out one Hyperlink property by
    ''' expression, typed as Boolean or String to match that property.
    ''' </summary>
    Public Overrides Sub RegisterDynamics(ByVal e As RegisterDynamicsArgs(Of Hyperlink))
      MyBase.RegisterDynamics(e)
      e.RegisterClient(Of Boolean)(Function(o) o.Enabled)
      e.RegisterClient(Of String)(Function(o) o.Label)
    End Sub

  End Class

End Namespace
