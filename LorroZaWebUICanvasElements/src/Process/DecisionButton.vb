' Defines two Process-canvas elements, a decision button and a decision list, each with a toolbox
' entry restricted to Process canvases. DecisionButtonFeature edits only the button's Image, Label
' and Decision. Tooltip is edited by a separate feature. DecisionId, DefaultLabel, Enabled and
' Styles are left unedited by the features here.
Imports LorroZa.Services.Canvas
Imports LorroZa.Services.PortfolioRecord
Imports LorroZa.Web.UI.Canvas.Design
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers
Imports LorroZa.Web.UI.Canvas.Elements.Common
Imports LorroZa.Web.UI.Canvas.Initialization

Namespace Process

    Public Class DecisionButton
        Inherits Element
        Implements IButtonStyles

        Public Sub New()
            Label = "Label"
            ' Styles has no initializer on the property, so the constructor creates it; FormButton
            ' gets its ButtonStyles from a New initializer instead.
            Styles = New ButtonStyles
            Height = 40
            Width = 100
            ComponentName = "Process Decision Button"
            ComponentScript = "PDJS.Canvas.Core.Process.DecisionButton"
        End Sub

        Public Property Decision As String
        ''' <summary>
        ''' This is nullable, so a button can exist without a decision id.
        ''' </summary>
        Public Property DecisionId As Integer?
        Public Property DefaultLabel As String
        Public Property Enabled As Boolean
        <MapsToAttribute>
        Public Property Image As String
        Public Property Label As String
        Public Property Styles As ButtonStyles Implements IButtonStyles.Styles
        Public Property Tooltip As String
    End Class

    <RestrictToCanvasTypes(CanvasType.Process)>
    Public Class ToolboxDecisionButton
        Inherits ToolBoxElementValidated(Of DecisionButton)

        Sub New()
            MyBase.New("Decision Button", "button_ok.png", "Process")
        End Sub
    End Class

    <ResourceAssignment(GetType(CanvasRx), "DecisionButton")>
    Public Class DecisionButtonFeature
        Inherits Feature(Of DecisionButton)

        Public Sub New(parent As TargetContext)
            MyBase.New(parent)
        End Sub

        <[Order](2)>
        <ResourceSelectionEditor("Image",
                                 {".jpeg", ".jpg", ".png", ".bmp", ".gif"})>
        Public Property Image As String

        <[Order](1)>
        <StringEditor(AllowDataTags:=True)>
        Public Property Label As String

        ''' <summary>
        ''' Decision is capped at 50 characters by its editor.
        ''' </summary>
        <[Order](1)>
        <StringEditor(Max:=50)>
        <MapErrorCodes(0)>
        Public Property Decision As String

        ''' <summary>
        ''' Load and Save copy the same three properties each way, so edits made here leave the
        ''' button's other properties unchanged.
        ''' </summary>
        Public Overrides Sub Load()
            Image = Target.Image
            Label = Target.Label
            Decision = Target.Decision
        End Sub

        Public Overrides Sub Save()
            Target.Image = Image
            Target.Label = Label
            Target.Decision = Decision
        End Sub
    End Class

    Public Class ProcessDecisions
        Inherits Element

        Public Sub New()

            ComponentName = "Process Decision List"
            ComponentScript = "PDJS.Canvas.Core.Process.ProcessDecisions"
            Height = 150
            Width = 300
            ' IsCreatable is set to False here, unlike the other elements in these files.
            IsCreatable = False
        End Sub

        ''' <summary>
        ''' The current key, stage, status and decision collection have no defaults and stay Nothing
        ''' until something assigns them.
        ''' </summary>
        Public Property CurrentKey As KeyNodeUIO

        Public Property CurrentStage As StageNodeUIO

        Public Property CurrentStatus As StatusNodeUIO

        Public Property Decisions As DecisionNodeCollectionUIO
    End Class

    <RestrictToCanvasTypes(CanvasType.Process)>
    Public Class ToolboxProcessDecisions
        Inherits ToolBoxElementValidated(Of ProcessDecisions)

        Sub New()
            MyBase.New("Decision List", "list_style_numbered.png", "Process")
        End Sub
    End Class
End Namespace
