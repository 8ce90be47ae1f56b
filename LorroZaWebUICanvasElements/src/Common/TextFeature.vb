' Style editor for a Text element. Each property mirrors one style setting of Text and gets its
' editor from its attributes. Load copies the values from the target and Save copies them back.
' The Order numbers start again at 1 between the alignment pair and the appearance settings.
' HtmlUnits marks the free-text size fields: radius, border width and padding.
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers
Imports LorroZa.Web.UI.Canvas.Editors
Imports LorroZa.Web.UI.Canvas.Elements.Shapes.Editors
Imports Sydatra.Client.Canvas

Namespace Common
    <ResourceAssignment(GetType(CanvasRx), "Text")>
    Public Class TextFeature
        Inherits Feature(Of Text)

        <Order(1)> <TextAlignmentEditor(TextAlignmentEditor.AlignmentType.Horizontal)> Public Property HorizontalAlignment As String
        <Order(2)> <TextAlignmentEditor(TextAlignmentEditor.AlignmentType.Vertical)> Public Property VerticalAlignment As String

        <Order(1)> <ColorEditor()> Public Property BackgroundColor As String
        <Order(2)> <ColorEditor()> Public Property BorderColor As String
        <Order(3)> <StringEditor(), HtmlUnits()> Public Property BorderRadius As String
        <Order(4)> <HtmlBorderEditor()> Public Property BorderStyle As String
        <Order(5)> <StringEditor(), HtmlUnits()> Public Property BorderWidth As String
        <Order(6), StringEditor(), HtmlUnits()> Public Property Padding As String
        ''' <summary>
        ''' Unlike the other two color editors here, this one sets a theme default id and turns
        ''' AllowTransparent off.
        ''' </summary>
        <Order(7)> <ColorEditor(DefaultId:="veldemex-theme-base-1-text-color", AllowTransparent:=False)> Public Property TextColor As String

        Public Sub New(context As TargetContext)
            MyBase.New(context)
        End Sub

        ''' <summary>
        ''' Copies every style value, so an edit starts from the element's current settings,
        ''' including its constructor defaults.
        ''' </summary>
        Public Overrides Sub Load()
            HorizontalAlignment = Target.HorizontalAlignment
            VerticalAlignment = Target.VerticalAlignment
            BackgroundColor = Target.BackgroundColor
            BorderColor = Target.BorderColor
            BorderRadius = Target.BorderRadius
            BorderStyle = Target.BorderStyle
            BorderWidth = Target.BorderWidth
            Padding = Target.Padding
            TextColor = Target.TextColor
        End Sub

        ''' <summary>
        ''' Writes all nine values back. The order differs from Load, but each assignment only sets
        ''' a plain property, so the order does not matter.
        ''' </summary>
        Public Overrides Sub Save()
            Target.VerticalAlignment = VerticalAlignment
            Target.HorizontalAlignment = HorizontalAlignment
            Target.BackgroundColor = BackgroundColor
            Target.BorderColor = BorderColor
            Target.BorderRadius = BorderRadius
            Target.BorderStyle = BorderStyle
            Target.BorderWidth = BorderWidth
            Target.Padding = Padding
            Target.TextColor = TextColor
        End Sub
    End Class
End Namespace
