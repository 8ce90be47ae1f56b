' Edits an Image's URL, enabled flag, click action and border radius. Load copies each value from
' Target, Save writes each one back, and the attributes set the editor and display order for each
' property. RegisterDynamics adds Enabled and ImageUrl as client values after the base
' registrations.
Imports System.Linq.Expressions
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Common

  <ResourceAssignment(GetType(CanvasRx), "ImageButton")>
  Public Class ImageGeneralFeature
    Inherits ComponentFeatureBase(Of Image)

    Public Sub New(parent As TargetContext)
      MyBase.New(parent)
    End Sub

    ''' <summary>
    ''' ImageUrl shares order 1 with Enabled. Its selection editor is given the five listed image
    ''' file extensions.
    ''' </summary>
    <Order(1)>
    <MapErrorCodes(0)>
    <ResourceSelectionEditor("ImageUrl", ".jpeg", ".jpg", ".png", ".bmp", ".gif")>
    Public Property ImageUrl As String

    <Order(1)>
    <BooleanEditor>
    Public Property Enabled As Boolean

    <Order(2)>
    <MapErrorCodes(1)>
    <ActionEditor>
    Public Property OnClick As Action

    ''' <summary>
    ''' BorderRadius is a free string with HTML units, such as "8px", and it has no Order attribute.
    ''' </summary>
    <StringEditor>
    <HtmlUnits>
    Public Property BorderRadius As String

    Public Overrides Sub Load()
      ImageUrl = Target.ImageUrl
      Enabled = Target.Enabled
      OnClick = Target.OnClick
      BorderRadius = Target.BorderRadius
    End Sub

    Public Overrides Sub Save()
      Target.ImageUrl = ImageUrl
      Target.Enabled = Enabled
      Target.OnClick = OnClick
      Target.BorderRadius = BorderRadius
    End Sub

    Public Overrides Sub RegisterDynamics(ByVal e As RegisterDynamicsArgs(Of Image))
      MyBase.RegisterDynamics(e)
      e.RegisterClient(Of Boolean)(Function(o) o.Enabled)
      e.RegisterClient(Of String)(Function(o) o.ImageUrl)
    End Sub

  End Class

End Namespace
