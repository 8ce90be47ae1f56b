' Edits a hyperlink's font name, font size, text colour, hover text colour and horizontal
' alignment. Load copies each value from the target and Save writes each one back.
Imports Sydatra.Client
Imports LorroZa.Web.UI.Canvas.Elements.Shapes.Editors
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Common
    <ResourceAssignment(GetType(CanvasRx), "Hyperlink")>
    Public Class HyperlinkStylesFeature
        Inherits ComponentFeatureBase(Of Hyperlink)

        Public Sub New(parent As TargetContext)
            MyBase.New(parent)
        End Sub
        <Order(1)>
        <FontNameEditor>
        Public Property FontName As String
        <Order(2)>
        <FontSizeEditor>
        Public Property FontSize As Integer
        <Order(3)>
        <ColorEditor(DefaultId:="veldemex-theme-link-text-color")>
        Public Property ForeColor As String
        <Order(4)>
        <TextAlignmentEditor(TextAlignmentEditor.AlignmentType.Horizontal)>
        Public Property TextAlignment As String
        ''' <summary>
        ''' Shares Order 1 with FontName and the same default colour id as ForeColor. The two link
        ''' colours therefore start out identical until one is changed.
        ''' </summary>
        <Order(1)>
        <ColorEditor(DefaultId:="veldemex-theme-link-text-color")>
        Public Property HoverForeColor As String


        Public Overrides Sub Load()
            ' Load the properties
            FontName = Target.FontName
            FontSize = Target.FontSize
            ForeColor = Target.ForeColor
            HoverForeColor = Target.HoverForeColor
            TextAlignment = Target.TextAlignment
        End Sub

        Public Overrides Sub Save()
            ' Transfer the properties
            Target.FontName = FontName
            ' FontSize is an Integer, so an unset value is saved as 0 rather than left empty.
            Target.FontSize = FontSize
            Target.ForeColor = ForeColor
            Target.HoverForeColor = HoverForeColor
            Target.TextAlignment = TextAlignment
        End Sub

    End Class

End Namespace
