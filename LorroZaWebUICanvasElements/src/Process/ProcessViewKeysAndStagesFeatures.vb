' Two editor feature classes expose the key and stage display settings of a ProcessView as
' properties that editors bind to through attributes. Each class copies values from its Target
' into these properties in Load and writes the same values back in Save, so an edit reaches the
' view only after Save runs. MeetsLoadConditions ties each class to one flag of the view, ShowKeys
' or ShowStages. The Ignore attributes on the colour and border-width properties name the class's
' own check methods, and those methods read the view's stored show flags, not this class's
' properties.
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Process

    ''' <summary>
    ''' Assigns this feature the resource named ProcessViewKeys under CanvasRx; the stages class
    ''' below uses ProcessViewStages in the same way.
    ''' </summary>
    <ResourceAssignment(GetType(CanvasRx), "ProcessViewKeys")>
    Public Class ProcessViewKeysFeature
        Inherits Feature(Of ProcessView)

        ''' <summary>
        ''' Passes the context straight to the base Feature, which provides Target; no property is
        ''' filled here, so each holds its type's default value until Load runs.
        ''' </summary>
        Public Sub New(ByVal parent As TargetContext)
            MyBase.New(parent)
        End Sub

#Region " Properties and Respective Editors "

#Region " Sizing "

        ''' <summary>
        ''' Height is paired with Target.KeyHeight by explicit lines in Load and Save, not by
        ''' matching names, so renaming either side means changing both methods.
        ''' </summary>
        <Order(1)>
        <IntegerEditor()>
        Public Property Height As Integer

        <Order(2)>
        <FontSizeEditor()>
        Public Property FontSize As Integer

#End Region

#Region " Current Key "

        ''' <summary>
        ''' ShowVisited and ShowCurrent are guarded only indirectly: ShowCurrentDisabled reads
        ''' Target.ShowCurrentKey, so a change to this property affects that check only after Save
        ''' copies it to the view.
        ''' </summary>
        <Order(4)>
        <OnChangePostback(False)>
        <BooleanEditor()>
        Public Property ShowCurrent As Boolean

        ''' <summary>
        ''' Each current-key style property carries Ignore naming ShowCurrentDisabled with True; for
        ''' example, with Target.ShowCurrentKey False the check returns True, matching the value in
        ''' the attribute.
        ''' </summary>
        <Order(1)>
        <Ignore("ShowCurrentDisabled", True)>
        <ColorEditor(DefaultId:="veldemex-theme-canvas-process-current-key-back-color")>
        Public Property CurrentBackColor As String

        <Order(2)>
        <Ignore("ShowCurrentDisabled", True)>
        <ColorEditor(DefaultId:="veldemex-theme-canvas-process-current-key-text-color")>
        Public Property CurrentForeColor As String

        <Order(3)>
        <Ignore("ShowCurrentDisabled", True)>
        <ColorEditor(DefaultId:="veldemex-theme-canvas-process-current-key-border-color")>
        Public Property CurrentBorderColor As String

        ''' <summary>
        ''' Border widths use BorderWidthEditor with the arguments 1 and 50, the same pair given to
        ''' every border-width property in both classes.
        ''' </summary>
        <Order(4)>
        <Ignore("ShowCurrentDisabled", True)>
        <UI.Canvas.Editors.BorderWidthEditor(1, 50)>
        Public Property CurrentBorderWidth As Integer

#End Region

#Region " Visited Key "

        ''' <summary>
        ''' Works like ShowCurrent for visited keys; Load fills it from Target.ShowVisitedKeys, and
        ''' ShowVisitedDisabled reads that same view flag.
        ''' </summary>
        <Order(3)>
        <OnChangePostback(False)>
        <BooleanEditor()>
        Public Property ShowVisited As Boolean

        <Order(1)>
        <Ignore("ShowVisitedDisabled", True)>
        <ColorEditor(DefaultId:="veldemex-theme-canvas-process-visited-key-back-color")>
        Public Property VisitedBackColor As String

        <Order(2)>
        <Ignore("ShowVisitedDisabled", True)>
        <ColorEditor(DefaultId:="veldemex-theme-canvas-process-visited-key-text-color")>
        Public Property VisitedForeColor As String

        <Order(3)>
        <Ignore("ShowVisitedDisabled", True)>
        <ColorEditor(DefaultId:="veldemex-theme-canvas-process-visited-key-border-color")>
        Public Property VisitedBorderColor As String

        <Order(4)>
        <Ignore("ShowVisitedDisabled", True)>
        <UI.Canvas.Editors.BorderWidthEditor(1, 50)>
        Public Property VisitedBorderWidth As Integer

#End Region

#End Region

#Region " Overrides "

        ''' <summary>
        ''' Copies every editable setting from the view; each line needs a matching line in Save, or
        ''' a property would be shown but never stored, or stored without being loaded.
        ''' </summary>
        Public Overrides Sub Load()
            Height = Target.KeyHeight
            ShowCurrent = Target.ShowCurrentKey
            ShowVisited = Target.ShowVisitedKeys
            FontSize = Target.KeyFontSize
            CurrentBackColor = Target.CurrentKeyBackColor
            CurrentBorderColor = Target.CurrentKeyBorderColor
            CurrentBorderWidth = Target.CurrentKeyBorderWidth
            CurrentForeColor = Target.CurrentKeyForeColor
            VisitedBackColor = Target.VisitedKeyBackColor
            VisitedBorderColor = Target.VisitedKeyBorderColor
            VisitedBorderWidth = Target.VisitedKeyBorderWidth
            VisitedForeColor = Target.VisitedKeyForeColor
        End Sub

        ''' <summary>
        ''' Writes each property back using the same pairs as Load; values go across as they stand,
        ''' with no range or null check here, so a Nothing colour string reaches the view unchanged.
        ''' </summary>
        Public Overrides Sub Save()
            Target.KeyHeight = Height
            Target.ShowCurrentKey = ShowCurrent
            Target.ShowVisitedKeys = ShowVisited
            Target.KeyFontSize = FontSize
            Target.CurrentKeyBackColor = CurrentBackColor
            Target.CurrentKeyBorderColor = CurrentBorderColor
            Target.CurrentKeyBorderWidth = CurrentBorderWidth
            Target.CurrentKeyForeColor = CurrentForeColor
            Target.VisitedKeyBackColor = VisitedBackColor
            Target.VisitedKeyBorderColor = VisitedBorderColor
            Target.VisitedKeyBorderWidth = VisitedBorderWidth
            Target.VisitedKeyForeColor = VisitedForeColor
        End Sub

        ''' <summary>
        ''' Depends only on the view's ShowKeys flag, not on ShowCurrent or ShowVisited; with
        ''' ShowKeys False the result is False whatever the other settings are.
        ''' </summary>
        Public Overrides Function MeetsLoadConditions() As Boolean
            Return Target.ShowKeys
        End Function

#End Region

#Region " Checks "

        ''' <summary>
        ''' Negates the view's stored flag rather than the ShowVisited property, so it reflects the
        ''' state last loaded from or saved to the view.
        ''' </summary>
        Public Function ShowVisitedDisabled() As Boolean
            Return Not Target.ShowVisitedKeys
        End Function

        Public Function ShowCurrentDisabled() As Boolean
            Return Not Target.ShowCurrentKey
        End Function
#End Region

    End Class

    ''' <summary>
    ''' Follows the same pattern as the keys feature for stages, adding a selected-stage group and
    ''' the ShowDecisions switch.
    ''' </summary>
    <ResourceAssignment(GetType(CanvasRx), "ProcessViewStages")>
    Public Class ProcessViewStagesFeature
        Inherits Feature(Of ProcessView)

        Public Sub New(ByVal parent As TargetContext)
            MyBase.New(parent)
        End Sub

#Region " Properties and Respective Editors "

#Region " Sizing "

        <Order(1)>
        <IntegerEditor()>
        Public Property Height As Integer

        <Order(2)>
        <FontSizeEditor()>
        Public Property FontSize As Integer

#End Region

#Region " Current Stage "

        <Order(3)>
        <OnChangePostback(False)>
        <BooleanEditor()>
        Public Property ShowCurrent As Boolean

        <Order(1)>
        <Ignore("ShowCurrentDisabled", True)>
        <ColorEditor(DefaultId:="veldemex-theme-canvas-process-current-stage-back-color")>
        Public Property CurrentBackColor As String

        <Order(2)>
        <Ignore("ShowCurrentDisabled", True)>
        <ColorEditor(DefaultId:="veldemex-theme-canvas-process-current-stage-text-color")>
        Public Property CurrentForeColor As String

        <Order(3)>
        <Ignore("ShowCurrentDisabled", True)>
        <ColorEditor(DefaultId:="veldemex-theme-canvas-process-current-stage-border-color")>
        Public Property CurrentBorderColor As String

        <Order(5)>
        <Ignore("ShowCurrentDisabled", True)>
        <UI.Canvas.Editors.BorderWidthEditor(1, 50)>
        Public Property CurrentBorderWidth As Integer

#End Region

#Region " Selected Stage "

        ''' <summary>
        ''' The selected-stage properties carry no Ignore attribute, so no check method is tied to
        ''' them and no show flag governs them here.
        ''' </summary>
        <Order(1)>
        <ColorEditor(DefaultId:="veldemex-theme-canvas-process-selected-stage-back-color")>
        Public Property SelectedBackColor As String

        <Order(2)>
        <ColorEditor(DefaultId:="veldemex-theme-canvas-process-selected-stage-text-color")>
        Public Property SelectedForeColor As String

        <Order(3)>
        <ColorEditor(DefaultId:="veldemex-theme-canvas-process-selected-stage-border-color")>
        Public Property SelectedBorderColor As String

        <Order(4)>
        <UI.Canvas.Editors.BorderWidthEditor(1, 50)>
        Public Property SelectedBorderWidth As Integer

#End Region

#Region " Visited Stage "

        <Order(4)>
        <OnChangePostback(False)>
        <BooleanEditor()>
        Public Property ShowVisited As Boolean

        <Order(1)>
        <Ignore("ShowVisitedDisabled", True)>
        <ColorEditor(DefaultId:="veldemex-theme-canvas-process-visited-stage-back-color")>
        Public Property VisitedBackColor As String

        <Order(2)>
        <Ignore("ShowVisitedDisabled", True)>
        <ColorEditor(DefaultId:="veldemex-theme-canvas-process-visited-stage-text-color")>
        Public Property VisitedForeColor As String

        <Order(3)>
        <Ignore("ShowVisitedDisabled", True)>
        <ColorEditor(DefaultId:="veldemex-theme-canvas-process-visited-stage-border-color")>
        Public Property VisitedBorderColor As String

        <Order(4)>
        <Ignore("ShowVisitedDisabled", True)>
        <UI.Canvas.Editors.BorderWidthEditor(1, 50)>
        Public Property VisitedBorderWidth As Integer

#End Region

#Region " Child Nodes "

        ''' <summary>
        ''' ShowDecisions is paired with Target.ShowDecisionDestinations; it has a BooleanEditor
        ''' but, unlike ShowCurrent and ShowVisited, no OnChangePostback attribute.
        ''' </summary>
        <Order(5)>
        <BooleanEditor()>
        Public Property ShowDecisions As Boolean

#End Region

#End Region

#Region " Overrides "

        ''' <summary>
        ''' Fills all seventeen properties from the view's stage settings; Save must keep the same
        ''' seventeen pairs in step.
        ''' </summary>
        Public Overrides Sub Load()
            Height = Target.StageHeight
            ShowCurrent = Target.ShowCurrentStage
            ShowVisited = Target.ShowVisitedStages
            FontSize = Target.StageFontSize
            CurrentBackColor = Target.CurrentStageBackColor
            CurrentBorderColor = Target.CurrentStageBorderColor
            CurrentBorderWidth = Target.CurrentStageBorderWidth
            CurrentForeColor = Target.CurrentStageForeColor
            SelectedBackColor = Target.SelectedStageBackColor
            SelectedBorderColor = Target.SelectedStageBorderColor
            SelectedBorderWidth = Target.SelectedStageBorderWidth
            SelectedForeColor = Target.SelectedStageForeColor
            VisitedBackColor = Target.VisitedStageBackColor
            VisitedBorderColor = Target.VisitedStageBorderColor
            VisitedBorderWidth = Target.VisitedStageBorderWidth
            VisitedForeColor = Target.VisitedStageForeColor
            ShowDecisions = Target.ShowDecisionDestinations
        End Sub

        ''' <summary>
        ''' Writes the seventeen properties back to the view; after Save, ShowCurrentDisabled and
        ''' ShowVisitedDisabled report the newly stored flags.
        ''' </summary>
        Public Overrides Sub Save()
            Target.StageHeight = Height
            Target.ShowCurrentStage = ShowCurrent
            Target.ShowVisitedStages = ShowVisited
            Target.StageFontSize = FontSize
            Target.CurrentStageBackColor = CurrentBackColor
            Target.CurrentStageBorderColor = CurrentBorderColor
            Target.CurrentStageBorderWidth = CurrentBorderWidth
            Target.CurrentStageForeColor = CurrentForeColor
            Target.SelectedStageBackColor = SelectedBackColor
            Target.SelectedStageBorderColor = SelectedBorderColor
            Target.SelectedStageBorderWidth = SelectedBorderWidth
            Target.SelectedStageForeColor = SelectedForeColor
            Target.VisitedStageBackColor = VisitedBackColor
            Target.VisitedStageBorderColor = VisitedBorderColor
            Target.VisitedStageBorderWidth = VisitedBorderWidth
            Target.VisitedStageForeColor = VisitedForeColor
            Target.ShowDecisionDestinations = ShowDecisions
        End Sub

        ''' <summary>
        ''' Depends only on Target.ShowStages, the stage counterpart of ShowKeys in the keys
        ''' feature.
        ''' </summary>
        Public Overrides Function MeetsLoadConditions() As Boolean
            Return Target.ShowStages
        End Function

#End Region

#Region " Checks "

        Public Function ShowVisitedDisabled() As Boolean
            Return Not Target.ShowVisitedStages
        End Function

        ''' <summary>
        ''' Returns True when Target.ShowCurrentStage is False, the case named with True in the
        ''' Ignore attributes on the current-stage properties.
        ''' </summary>
        Public Function ShowCurrentDisabled() As Boolean
            Return Not Target.ShowCurrentStage
        End Function

#End Region

    End Class
End Namespace
