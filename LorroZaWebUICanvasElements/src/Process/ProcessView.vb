Imports LorroZa.Web.UI.Canvas.Design
Imports LorroZa.Services.Canvas
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers
Imports System.Web.Mvc

Namespace Process

    ''' <summary>
    ''' Designer element that draws the process keys and stages in a grid, with separate colours and
    ''' border widths for current, visited and selected nodes.
    ''' </summary>
    Public Class ProcessView
        Inherits Element

#Region " Private Vars "

        ''' <summary>
        ''' KeyHeight and StageHeight default to 120, the same as the element height set in the
        ''' constructor.
        ''' </summary>
        Private _KeyHeight As Integer = 120
        ''' <summary>
        ''' Keys default to a larger font than stages: 16 against 12.
        ''' </summary>
        Private _KeyFontSize As Integer = 16
        ''' <summary>
        ''' StageHeight and KeyHeight are stored separately, so changing one never moves the other.
        ''' Neither setter touches the element's own Height, which the constructor pins at 120.
        ''' </summary>
        Private _StageHeight As Integer = 120
        Private _StageFontSize As Integer = 12
        ''' <summary>
        ''' GridColumnWidth also starts at 120. It is the only one of these size fields that
        ''' ProcessViewFeature edits; KeyHeight, StageHeight and both font sizes change only through
        ''' code.
        ''' </summary>
        Private _GridColumnWidth As Integer = 120

        ''' <summary>
        ''' Only ShowKeys starts True, so a new viewer shows keys and nothing else.
        ''' </summary>
        Private _ShowKeys As Boolean = True
        Private _ShowCurrentKey As Boolean = False
        Private _ShowVisitedKeys As Boolean = False
        ''' <summary>
        ''' ShowStages is one of the two flags ProcessViewFeature exposes. With ShowKeys it decides
        ''' whether any section is shown, and turning both off is the state that the
        ''' ProcessViewerMustContainElements code describes.
        ''' </summary>
        Private _ShowStages As Boolean = False
        Private _ShowCurrentStage As Boolean = False
        Private _ShowVisitedStages As Boolean = False

        ''' <summary>
        ''' No initializer, so this starts False like the other hidden-by-default flags.
        ''' </summary>
        Private _ShowDecisionDestinations As Boolean

        ''' <summary>
        ''' The current key, stage and status start as Nothing, and nothing in this class assigns
        ''' them. Anyone reading CurrentKey, CurrentStage or CurrentStatus must allow for Nothing.
        ''' </summary>
        Private _CurrentKey As KeyNodeUIO
        Private _CurrentStage As StageNodeUIO
        Private _CurrentStatus As StatusNodeUIO
        ''' <summary>
        ''' Both collections start empty rather than Nothing. The setters still accept Nothing.
        ''' </summary>
        Private _Keys As KeyNodeCollectionUIO = New KeyNodeCollectionUIO()
        Private _Stages As StageNodeCollectionUIO = New StageNodeCollectionUIO()

        ''' <summary>
        ''' Colour strings start as Nothing, and only the border widths have defaults.
        ''' </summary>
        Private _CurrentStageBackColor As String
        Private _CurrentStageBorderColor As String
        ''' <summary>
        ''' Current nodes get a 5-wide border and visited or selected nodes get 1, which sets them
        ''' apart by default.
        ''' </summary>
        Private _CurrentStageBorderWidth As Integer = 5
        Private _CurrentStageForeColor As String
        ''' <summary>
        ''' Only stages have a Selected style group. Keys have just Current and Visited groups, so
        ''' these four fields have no key counterpart.
        ''' </summary>
        Private _SelectedStageBackColor As String
        Private _SelectedStageBorderColor As String
        Private _SelectedStageBorderWidth As Integer = 1
        Private _SelectedStageForeColor As String
        Private _VisitedStageBackColor As String
        Private _VisitedStageBorderColor As String
        Private _VisitedStageBorderWidth As Integer = 1
        Private _VisitedStageForeColor As String

        ''' <summary>
        ''' The key fields are stored separately from the stage fields. A colour or width set for
        ''' the current stage does not carry over to the current key, and the reverse also holds.
        ''' </summary>
        Private _CurrentKeyBackColor As String
        Private _CurrentKeyBorderColor As String
        Private _CurrentKeyBorderWidth As Integer = 5
        Private _CurrentKeyForeColor As String
        Private _VisitedKeyBackColor As String
        Private _VisitedKeyBorderColor As String
        Private _VisitedKeyBorderWidth As Integer = 1
        Private _VisitedKeyForeColor As String

#End Region

#Region " Constructor "

        ''' <summary>
        ''' Sets the component's display name and the client script that draws it, then its size. No
        ''' property of this class is assigned here, so the field initializers above are the only
        ''' defaults.
        ''' </summary>
        Public Sub New()
            Me.ComponentName = "Process Viewer"
            Me.ComponentScript = "PDJS.Canvas.Core.Process.ProcessView"
            Me.Height = 120
            ' No MinWidth or MaxWidth is set here, so only the height is pinned, while the width
            ' of 300 remains open to change.
            Me.Width = 300
            ' MinHeight and MaxHeight copy Height, so this must come after Height is set. With
            ' both at 120 the height is fixed. If Height changes, these two lines follow it only
            ' because they read it afterwards.
            Me.MinHeight = Me.Height
            Me.MaxHeight = Me.Height
        End Sub

#End Region

#Region " Public Properties "

        ''' <summary>
        ''' Each size and colour property below passes straight through to its field with no range
        ''' or format check. For example, a KeyHeight of 0 or -5 is stored as given.
        ''' </summary>
        <MapsToAttributeAttribute()>
        Public Property KeyHeight As Integer
            Get
                Return _KeyHeight
            End Get
            Set(value As Integer)
                _KeyHeight = value
            End Set
        End Property

        <MapsToAttributeAttribute()>
        Public Property KeyFontSize As Integer
            Get
                Return _KeyFontSize
            End Get
            Set(value As Integer)
                _KeyFontSize = value
            End Set
        End Property

        <MapsToAttributeAttribute()>
        Public Property StageHeight As Integer
            Get
                Return _StageHeight
            End Get
            Set(value As Integer)
                _StageHeight = value
            End Set
        End Property

        <MapsToAttributeAttribute()>
        Public Property StageFontSize As Integer
            Get
                Return _StageFontSize
            End Get
            Set(value As Integer)
                _StageFontSize = value
            End Set
        End Property

        <MapsToAttributeAttribute()>
        Public Property GridColumnWidth As Integer
            Get
                Return _GridColumnWidth
            End Get
            Set(value As Integer)
                ' ProcessViewFeature.Load reads this property and Save writes it, so this setter
                ' is how a column width chosen in the designer reaches the element.
                _GridColumnWidth = value
            End Set
        End Property

        ''' <summary>
        ''' Unlike ShowCurrentKey, this flag has no MapsToAttribute marker. The same holds for
        ''' ShowVisitedKeys, ShowStages and ShowVisitedStages.
        ''' </summary>
        Public Property ShowKeys As Boolean
            Get
                Return _ShowKeys
            End Get
            Set(value As Boolean)
                ' ProcessViewFeature.Load copies this value into its own ShowKeys. As a result,
                ' the True default is what the panel first shows for a new element.
                _ShowKeys = value
            End Set
        End Property

        <MapsToAttributeAttribute()>
        Public Property ShowCurrentKey As Boolean
            Get
                Return _ShowCurrentKey
            End Get
            Set(value As Boolean)
                _ShowCurrentKey = value
            End Set
        End Property

        Public Property ShowVisitedKeys As Boolean
            Get
                Return _ShowVisitedKeys
            End Get
            Set(value As Boolean)
                _ShowVisitedKeys = value
            End Set
        End Property

        Public Property ShowStages As Boolean
            Get
                Return _ShowStages
            End Get
            Set(value As Boolean)
                ' ShowStages defaults to False, so for a new element ProcessViewFeature's
                ' ShowStages toggle opens set to False.
                _ShowStages = value
            End Set
        End Property

        <MapsToAttributeAttribute()>
        Public Property ShowCurrentStage As Boolean
            Get
                Return _ShowCurrentStage
            End Get
            Set(value As Boolean)
                _ShowCurrentStage = value
            End Set
        End Property

        Public Property ShowVisitedStages As Boolean
            Get
                Return _ShowVisitedStages
            End Get
            Set(value As Boolean)
                _ShowVisitedStages = value
            End Set
        End Property

        ''' <summary>
        ''' ShowDecisionDestinations carries MapsToAttribute, but no feature in this file edits it.
        ''' It keeps its False default unless it is set in code.
        ''' </summary>
        <MapsToAttributeAttribute()>
        Public Property ShowDecisionDestinations As Boolean
            Get
                Return _ShowDecisionDestinations
            End Get
            Set(value As Boolean)
                _ShowDecisionDestinations = value
            End Set
        End Property

        ''' <summary>
        ''' CurrentKey, CurrentStage and CurrentStatus carry no MapsToAttribute marker, unlike the
        ''' colour and width properties.
        ''' </summary>
        Public Property CurrentKey As KeyNodeUIO
            Get
                Return _CurrentKey
            End Get
            Set(value As KeyNodeUIO)
                _CurrentKey = value
            End Set
        End Property

        Public Property CurrentStage As StageNodeUIO
            Get
                Return _CurrentStage
            End Get
            Set(value As StageNodeUIO)
                _CurrentStage = value
            End Set
        End Property

        ''' <summary>
        ''' Only a single status is held, for the current position; there is no status collection
        ''' alongside Keys and Stages.
        ''' </summary>
        Public Property CurrentStatus As StatusNodeUIO
            Get
                Return _CurrentStatus
            End Get
            Set(value As StatusNodeUIO)
                _CurrentStatus = value
            End Set
        End Property

        Public Property Keys As KeyNodeCollectionUIO
            Get
                ' The getter returns the stored collection itself, so adding to Keys changes this
                ' element's collection directly.
                Return _Keys
            End Get
            Set(value As KeyNodeCollectionUIO)
                _Keys = value
            End Set
        End Property

        Public Property Stages As StageNodeCollectionUIO
            Get
                ' As with Keys, callers get the live collection rather than a copy.
                Return _Stages
            End Get
            Set(value As StageNodeCollectionUIO)
                _Stages = value
            End Set
        End Property

        ''' <summary>
        ''' Colour strings are stored without parsing. Any text, including Nothing or an empty
        ''' string, is kept as given.
        ''' </summary>
        <MapsToAttributeAttribute()>
        Public Property CurrentStageBackColor As String
            Get
                Return _CurrentStageBackColor
            End Get
            Set(value As String)
                _CurrentStageBackColor = value
            End Set
        End Property

        <MapsToAttributeAttribute()>
        Public Property CurrentStageBorderColor As String
            Get
                Return _CurrentStageBorderColor
            End Get
            Set(value As String)
                _CurrentStageBorderColor = value
            End Set
        End Property

        ''' <summary>
        ''' The current-stage border width has no lower bound here, so 0 or a negative value is
        ''' stored like any other.
        ''' </summary>
        <MapsToAttributeAttribute()>
        Public Property CurrentStageBorderWidth As Integer
            Get
                Return _CurrentStageBorderWidth
            End Get
            Set(value As Integer)
                _CurrentStageBorderWidth = value
            End Set
        End Property

        <MapsToAttributeAttribute()>
        Public Property CurrentStageForeColor As String
            Get
                Return _CurrentStageForeColor
            End Get
            Set(value As String)
                _CurrentStageForeColor = value
            End Set
        End Property

        ''' <summary>
        ''' The selected-stage group has the same four settings as the current and visited groups:
        ''' back colour, border colour, border width and fore colour.
        ''' </summary>
        <MapsToAttributeAttribute()>
        Public Property SelectedStageBackColor As String
            Get
                Return _SelectedStageBackColor
            End Get
            Set(value As String)
                _SelectedStageBackColor = value
            End Set
        End Property

        <MapsToAttributeAttribute()>
        Public Property SelectedStageBorderColor As String
            Get
                Return _SelectedStageBorderColor
            End Get
            Set(value As String)
                _SelectedStageBorderColor = value
            End Set
        End Property

        ''' <summary>
        ''' This defaults to 1, the same as the visited width. Among these properties, only the
        ''' colours can therefore set a selected stage apart from a visited one by default.
        ''' </summary>
        <MapsToAttributeAttribute()>
        Public Property SelectedStageBorderWidth As Integer
            Get
                Return _SelectedStageBorderWidth
            End Get
            Set(value As Integer)
                _SelectedStageBorderWidth = value
            End Set
        End Property

        <MapsToAttributeAttribute()>
        Public Property SelectedStageForeColor As String
            Get
                Return _SelectedStageForeColor
            End Get
            Set(value As String)
                _SelectedStageForeColor = value
            End Set
        End Property

        <MapsToAttributeAttribute()>
        Public Property VisitedStageBackColor As String
            Get
                Return _VisitedStageBackColor
            End Get
            Set(value As String)
                _VisitedStageBackColor = value
            End Set
        End Property

        <MapsToAttributeAttribute()>
        Public Property VisitedStageBorderColor As String
            Get
                Return _VisitedStageBorderColor
            End Get
            Set(value As String)
                _VisitedStageBorderColor = value
            End Set
        End Property

        <MapsToAttributeAttribute()>
        Public Property VisitedStageBorderWidth As Integer
            Get
                Return _VisitedStageBorderWidth
            End Get
            Set(value As Integer)
                _VisitedStageBorderWidth = value
            End Set
        End Property

        <MapsToAttributeAttribute()>
        Public Property VisitedStageForeColor As String
            Get
                Return _VisitedStageForeColor
            End Get
            Set(value As String)
                _VisitedStageForeColor = value
            End Set
        End Property

        ''' <summary>
        ''' The key colour groups are Current and Visited only, matching the ShowCurrentKey and
        ''' ShowVisitedKeys flags. There is no selected-key flag and no selected-key colour.
        ''' </summary>
        <MapsToAttributeAttribute()>
        Public Property CurrentKeyBackColor As String
            Get
                Return _CurrentKeyBackColor
            End Get
            Set(value As String)
                _CurrentKeyBackColor = value
            End Set
        End Property

        <MapsToAttributeAttribute()>
        Public Property CurrentKeyBorderColor As String
            Get
                Return _CurrentKeyBorderColor
            End Get
            Set(value As String)
                _CurrentKeyBorderColor = value
            End Set
        End Property

        <MapsToAttributeAttribute()>
        Public Property CurrentKeyBorderWidth As Integer
            Get
                Return _CurrentKeyBorderWidth
            End Get
            Set(value As Integer)
                _CurrentKeyBorderWidth = value
            End Set
        End Property

        <MapsToAttributeAttribute()>
        Public Property CurrentKeyForeColor As String
            Get
                Return _CurrentKeyForeColor
            End Get
            Set(value As String)
                _CurrentKeyForeColor = value
            End Set
        End Property

        <MapsToAttributeAttribute()>
        Public Property VisitedKeyBackColor As String
            Get
                Return _VisitedKeyBackColor
            End Get
            Set(value As String)
                _VisitedKeyBackColor = value
            End Set
        End Property

        <MapsToAttributeAttribute()>
        Public Property VisitedKeyBorderColor As String
            Get
                Return _VisitedKeyBorderColor
            End Get
            Set(value As String)
                _VisitedKeyBorderColor = value
            End Set
        End Property

        <MapsToAttributeAttribute()>
        Public Property VisitedKeyBorderWidth As Integer
            Get
                Return _VisitedKeyBorderWidth
            End Get
            Set(value As Integer)
                _VisitedKeyBorderWidth = value
            End Set
        End Property

        <MapsToAttributeAttribute()>
        Public Property VisitedKeyForeColor As String
            Get
                Return _VisitedKeyForeColor
            End Get
            Set(value As String)
                _VisitedKeyForeColor = value
            End Set
        End Property

#End Region


    End Class

    ''' <summary>
    ''' Offered on both CanvasType.None and CanvasType.Process canvases.
    ''' </summary>
    <RestrictToCanvasTypes(CanvasType.None, CanvasType.Process)>
    Public Class ToolboxProcessView
        Inherits ToolBoxElementValidated(Of ProcessView)
        ''' <summary>
        ''' The base type ties this toolbox entry to ProcessView. The constructor supplies only
        ''' fixed text and an image file name, with no settings that vary per instance.
        ''' </summary>
        Public Sub New()
            MyBase.New("Viewer", "window_gear.png", "Process")
        End Sub
    End Class

    ''' <summary>
    ''' Panel for ProcessView that exposes only ShowKeys, ShowStages and GridColumnWidth. Colours,
    ''' heights, font sizes and the other flags are not touched by Load or Save.
    ''' </summary>
    <ResourceAssignment(GetType(CanvasRx), "ProcessView")>
    Public Class ProcessViewFeature
        Inherits Feature(Of ProcessView)

        ''' <summary>
        ''' The parent TargetContext goes to the base Feature, which provides the Target that Load
        ''' and Save read and write.
        ''' </summary>
        Public Sub New(ByVal parent As TargetContext)
            MyBase.New(parent)
        End Sub

#Region " Public Properties "

        ''' <summary>
        ''' Both toggles map the ProcessViewerMustContainElements error code, so an error with that
        ''' code can be shown on either field.
        ''' </summary>
        <Order(1)>
        <OnChangePostback(False)>
        <BooleanEditor("Show", "Hide")>
        <MapErrorCodes(CanvasProcessValidation.ProcessViewerMustContainElements)>
        Public Property ShowKeys As Boolean

        ''' <summary>
        ''' Order 2 places the stages toggle after the keys toggle. Like ShowKeys, it sets
        ''' OnChangePostback to False.
        ''' </summary>
        <Order(2)>
        <OnChangePostback(False)>
        <BooleanEditor("Show", "Hide")>
        <MapErrorCodes(CanvasProcessValidation.ProcessViewerMustContainElements)>
        Public Property ShowStages As Boolean

        ''' <summary>
        ''' Order restarts at 1, so this shares a value with ShowKeys. No range is given here, and
        ''' any integer, including zero or a negative, reaches Target on Save.
        ''' </summary>
        <Order(1)>
        <IntegerEditor()>
        Public Property GridColumnWidth As Integer

#End Region

#Region " Overridden Methods "

        ''' <summary>
        ''' Copies the three exposed values from the element into the panel. Running Load again
        ''' discards any panel edits that have not been saved.
        ''' </summary>
        Public Overrides Sub Load()
            GridColumnWidth = Target.GridColumnWidth
            ShowKeys = Target.ShowKeys
            ShowStages = Target.ShowStages
        End Sub

        ''' <summary>
        ''' Save writes straight to Target and adds no warnings of its own, unlike
        ''' ProcessStateFeature.Save.
        ''' </summary>
        Public Overrides Sub Save()
            ' Save copies all three panel values whether or not they changed. A Load followed by
            ' Save with no edits therefore writes back the same values.
            Target.GridColumnWidth = Me.GridColumnWidth
            Target.ShowKeys = Me.ShowKeys
            Target.ShowStages = Me.ShowStages
        End Sub

#End Region

    End Class

End Namespace
