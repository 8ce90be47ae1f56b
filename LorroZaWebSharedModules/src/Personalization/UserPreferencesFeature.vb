' Exposes a user's preferences as an editable feature over a PreferencesUIO target. Load copies
' five values from the target into this feature's properties, the editors change them, and Save
' writes the same five back. Each ListEditor attribute names a key that SetInitializationData
' fills with a choice list, so the key string must match in both places.
Imports LorroZa.Services.Themes
Imports LorroZa.Services.Personalization
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports Newtonsoft.Json
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers
Imports LorroZa.Web.Resources


Namespace Personalization

  <ResourceAssignment(GetType(LorroZa.Web.Resources.Features), "Preference")> _
  Public Class UserPreferencesFeature
    Inherits Feature(Of PreferencesUIO)

    Private _themeService As IThemeService = New ThemeServiceClient()
#Region "Constructors"
    Public Sub New(ByVal parent As TargetContext)
      MyBase.New(parent)
    End Sub

#End Region

#Region "Properties"

    <Order(1), ListEditor("ancestorDisplayModeList")> _
    Public Property ExplorerAncestorDisplayMode As AncestorDisplayMode

    <Order(2), BooleanEditor()> _
    Public Property OpenLastViewedExplorerFolder As Boolean

    <Order(1), ListEditor("onCreateBehaviorList")> _
    Public Property OnCreateBehavior As OnCreateBehavior

    <Order(2), ListEditor("onOpenBehaviorList")> _
    Public Property OnOpenBehavior As OnOpenBehavior

    ''' <summary>
    ''' Defaults to 14, inside the 8 to 25 range offered by scrollBarSizeList; Load replaces it with
    ''' the target's value.
    ''' </summary>
    <Order(1), ListEditor("scrollBarSizeList")> _
    Public Property ScrollBarsSize As Integer = 14

#End Region

#Region "Methods"

    ''' <summary>
    ''' Only these five properties are copied; UserId, IsAdmin and XmlFormatSettings on the target
    ''' are not touched here or in Save.
    ''' </summary>
    Public Overrides Sub Load()
      Me.ExplorerAncestorDisplayMode = Me.Target.ExplorerAncestorDisplayMode
      Me.OpenLastViewedExplorerFolder = Me.Target.OpenLastViewedExplorerFolder
      Me.OnCreateBehavior = Me.Target.OnCreateBehavior
      Me.OnOpenBehavior = Me.Target.OnOpenBehavior
      ' The target property is ScrollBarSize, singular, while this feature's is ScrollBarsSize.
      Me.ScrollBarsSize = Me.Target.ScrollBarSize
    End Sub

    Public Overrides Sub Save()
      Me.Target.ExplorerAncestorDisplayMode = Me.ExplorerAncestorDisplayMode
      Me.Target.OpenLastViewedExplorerFolder = Me.OpenLastViewedExplorerFolder
      Me.Target.OnCreateBehavior = Me.OnCreateBehavior
      Me.Target.OnOpenBehavior = Me.OnOpenBehavior
      Me.Target.ScrollBarSize = Me.ScrollBarsSize
    End Sub


    ''' <summary>
    ''' Dictionary.Add throws if a key is already present, so this must run on a dictionary that
    ''' does not yet hold any of these four keys.
    ''' </summary>
    Protected Overrides Sub SetInitializationData(ByVal data As Generic.Dictionary(Of String, Object))
      data.Add("ancestorDisplayModeList", New EditorList() From {
      New EditorListItem("Show in descending order", AncestorDisplayMode.Descending),
      New EditorListItem("Show in ascending order", AncestorDisplayMode.Ascending),
      New EditorListItem("Do not show", AncestorDisplayMode.None)
      })
      data.Add("onCreateBehaviorList", New EditorList() From {
        New EditorListItem("Default behavior", OnCreateBehavior.Default),
        New EditorListItem("Prompt to open", OnCreateBehavior.Prompt),
        New EditorListItem("No prompt", OnCreateBehavior.NoPrompt)
        })
      data.Add("onOpenBehaviorList", New EditorList() From {
        New EditorListItem("Open in current window", OnOpenBehavior.Explorer),
        New EditorListItem("Open in new window", OnOpenBehavior.NewWindow)
        })
      Dim scrollBarSizeList As EditorList = New EditorList()
      ' Both bounds are inclusive, giving 18 entries whose display text is the number itself, for
      ' example 8 shows as "8".
      For size As Integer = 8 To 25
        scrollBarSizeList.Add(New EditorListItem(size.ToString(), size))
      Next
      data.Add("scrollBarSizeList", scrollBarSizeList)
    End Sub
#End Region
  End Class

End Namespace
