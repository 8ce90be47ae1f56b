' Edits a Markup element's background color, padding and scrolling mode. Load and Save copy these
' three values between the feature and Target. Scrolling is picked from a list that
' SetInitializationData supplies under the key the ListEditor names.
Imports System.Linq.Expressions
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Common

  <ResourceAssignment(GetType(CanvasRx), "MarkupStyle")>
  Public Class MarkupStyleFeature
    Inherits Feature(Of Markup)

    Public Sub New(parent As TargetContext)
      MyBase.New(parent)
    End Sub

    <ColorEditor(DefaultId:="veldemex-theme-base-1-back-color")>
    Public Property BackgroundColor As String

    <StringEditor>
    <HtmlUnits>
    Public Property Padding As String

    <ListEditor("scrollingList")>
    Public Property Scrolling As String

    Public Overrides Sub Load()
      BackgroundColor = Target.BackgroundColor
      Padding = Target.Padding
      Scrolling = Target.Scrolling
    End Sub

    Public Overrides Sub Save()
      Target.BackgroundColor = BackgroundColor
      Target.Padding = Padding
      Target.Scrolling = Scrolling
    End Sub

    ''' <summary>
    ''' Adds the choices under "scrollingList", the key named by the ListEditor on Scrolling. Each
    ''' ListItem pairs a display text with the stored value, so picking "Auto" saves "auto".
    ''' Dictionary.Add throws if the key is already present.
    ''' </summary>
    Protected Overrides Sub SetInitializationData(data As Dictionary(Of String, Object))
      MyBase.SetInitializationData(data)
      data.Add("scrollingList", New List(Of ListItem) From {
        New ListItem("None", "none"),
        New ListItem("Auto", "auto"),
        New ListItem("Vertical", "vertical"),
        New ListItem("Horizontal", "horizontal")
      })
    End Sub

  End Class

End Namespace
