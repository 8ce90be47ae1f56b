' Edits a chart's series styling: gradient, data labels and tooltips, each mapped one to one
' between editor properties and Target.Style.Series. Load and Save copy the label and tooltip
' settings field by field in both directions, while the gradient is normalised on load so a pie
' chart never shows a non-pie gradient or the reverse. The gradient choices depend on IsPie and
' reach the editor through the initialization data under "gradientList", the key the Gradient
' property's ListEditor names. Order values restart at 1 within labels, tooltips and gradient.
Imports Sydatra

Imports LorroZa.Web.UI.Canvas.Elements.Charts.Editors
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Charts
    <ResourceAssignment(GetType(CanvasRx), "SeriesStyle")>
    Public Class SeriesStyleFeature
        Inherits ChartFeature

#Region " Const Variables "

        ''' <summary>
        ''' Theme keys used as ColorEditor defaults for the label colors.
        ''' </summary>
        Const LABEL_BACK_COLOR As String = "veldemex-theme-canvas-chart-series-label-back-color"
        Const LABEL_BORDER_COLOR As String = "veldemex-theme-canvas-chart-series-label-border-color"
        Const LABEL_TEXT_COLOR As String = "veldemex-theme-canvas-chart-series-label-text-color"

        ''' <summary>
        ''' Theme keys used as ColorEditor defaults for the tooltip colors.
        ''' </summary>
        Const TOOLTIP_BACK_COLOR As String = "veldemex-theme-canvas-chart-series-tooltip-back-color"
        Const TOOLTIP_BORDER_COLOR As String = "veldemex-theme-canvas-chart-series-tooltip-border-color"
        Const TOOLTIP_TEXT_COLOR As String = "veldemex-theme-canvas-chart-series-tooltip-text-color"

#End Region

#Region " Public Properties "

        <Order(1)>
        <ColorEditor(DefaultId:=LABEL_BACK_COLOR)>
        Public Property LabelBackColor As String

        <Order(2)>
        <ColorEditor(DefaultId:=LABEL_BORDER_COLOR)>
        Public Property LabelBorderColor As String

        ''' <summary>
        ''' Border width and padding editors accept 0 to 10.
        ''' </summary>
        <Order(3)>
        <IntegerEditor(MinValue:=0, MaxValue:=10)>
        Public Property LabelBorderWidth As Integer

        ''' <summary>
        ''' Text colors disallow transparency, unlike the back and border colors.
        ''' </summary>
        <Order(4)>
        <ColorEditor(DefaultId:=LABEL_TEXT_COLOR, AllowTransparent:=False)>
        Public Property LabelColor As String

        <Order(5)>
        <DataVizFontNameEditor>
        Public Property LabelFontName As String

        <Order(6)>
        <DataVizFontSizeEditor>
        Public Property LabelFontSize As String

        <Order(7)>
        <IntegerEditor(MinValue:=0, MaxValue:=10)>
        Public Property LabelPadding As Integer

        <Order(8)>
        <BooleanEditor()>
        Public Property LabelVisible As Boolean

        <Order(1)>
        <ColorEditor(DefaultId:=TOOLTIP_BACK_COLOR)>
        Public Property TooltipBackColor As String

        <Order(2)>
        <ColorEditor(DefaultId:=TOOLTIP_BORDER_COLOR)>
        Public Property TooltipBorderColor As String

        <Order(3)>
        <IntegerEditor(MinValue:=0, MaxValue:=10)>
        Public Property TooltipBorderWidth As Integer

        <Order(4)>
        <ColorEditor(DefaultId:=TOOLTIP_TEXT_COLOR, AllowTransparent:=False)>
        Public Property TooltipColor As String

        <Order(5)>
        <DataVizFontNameEditor>
        Public Property TooltipFontName As String

        <Order(6)>
        <DataVizFontSizeEditor>
        Public Property TooltipFontSize As String

        <Order(7)>
        <IntegerEditor(MinValue:=0, MaxValue:=10)>
        Public Property TooltipPadding As Integer

        <Order(8)>
        <BooleanEditor()>
        Public Property TooltipVisible As Boolean

        ''' <summary>
        ''' Its choices come from the "gradientList" entry that SetGradientList adds.
        ''' </summary>
        <Order(1)>
        <ListEditor("gradientList")>
        Public Property Gradient As String

#End Region

#Region " Constructors "

        Public Sub New(ByVal parent As TargetContext)

            MyBase.New(parent)
        End Sub

#End Region

#Region " Feature Implementation "

        ''' <summary>
        ''' The gradient goes through LoadGradient rather than a direct copy, so the stored value
        ''' may be replaced before editing.
        ''' </summary>
        Public Overrides Sub Load()

            'Load Gradient
            LoadGradient()

            'Load Series Labels
            With Target.Style.Series.Labels

                LabelBackColor = .BackColor
                LabelBorderColor = .BorderColor
                LabelBorderWidth = .BorderWidth
                LabelColor = .Color
                LabelFontName = .FontName
                LabelFontSize = .FontSize
                LabelPadding = .Padding
                LabelVisible = .Visible

            End With

            'Load Series Tooltip
            With Target.Style.Series.Tooltip

                TooltipBackColor = .BackColor
                TooltipBorderColor = .BorderColor
                TooltipBorderWidth = .BorderWidth
                TooltipColor = .Color
                TooltipFontName = .FontName
                TooltipFontSize = .FontSize
                TooltipPadding = .Padding
                TooltipVisible = .Visible

            End With

        End Sub

        ''' <summary>
        ''' The gradient is saved as edited with no chart kind check; normalisation happens only on
        ''' load.
        ''' </summary>
        Public Overrides Sub Save()

            'Save Gradient
            Target.Style.Series.Gradient = Gradient

            'Save Series Labels
            With Target.Style.Series.Labels

                .BackColor = LabelBackColor
                .BorderColor = LabelBorderColor
                .BorderWidth = LabelBorderWidth
                .Color = LabelColor
                .FontName = LabelFontName
                .FontSize = LabelFontSize
                .Padding = LabelPadding
                .Visible = LabelVisible

            End With

            'Save Series Tooltip
            With Target.Style.Series.Tooltip

                .BackColor = TooltipBackColor
                .BorderColor = TooltipBorderColor
                .BorderWidth = TooltipBorderWidth
                .Color = TooltipColor
                .FontName = TooltipFontName
                .FontSize = TooltipFontSize
                .Padding = TooltipPadding
                .Visible = TooltipVisible

            End With

        End Sub

        Protected Overrides Sub SetInitializationData(ByVal data As Dictionary(Of String, Object))

            ' Base data is set first, then the gradient list is added to the same dictionary.
            MyBase.SetInitializationData(data)

            SetGradientList(data)

        End Sub

#End Region

#Region " Private Methods "

        Private Sub SetGradientList(data As Dictionary(Of String, Object))

            Dim items As New EditorList()
            items.Add(New EditorListItem("None", "none"))
            ' Worked case: a pie chart gets None, Rounded Bevel and Sharp Bevel; any other chart
            ' gets None and Glass.
            If Not IsPie Then items.Add(New EditorListItem("Glass", "glass"))
            If IsPie Then
                items.Add(New EditorListItem("Rounded Bevel", "roundedBevel"))
                items.Add(New EditorListItem("Sharp Bevel", "sharpBevel"))
            End If
            ' Dictionary.Add throws if "gradientList" is already present in data.
            data.Add("gradientList", items)

        End Sub

        Private Sub LoadGradient()
            ' "none" counts as a pie gradient, but it is valid for both types. A missing gradient
            ' skips the check below and takes the chart kind's default.
            Dim isPieGradient As Boolean = Target.Style.Series.Gradient = "roundedBevel" OrElse
                                            Target.Style.Series.Gradient = "sharpBevel" OrElse
                                            Target.Style.Series.Gradient = "none"

            ' And binds tighter than Or, so this tests for a mismatch between chart kind and
            ' gradient kind. Example: a pie chart storing "glass" becomes "none", and a bar chart
            ' storing "sharpBevel" becomes "none"; a bar chart storing "none" also counts as a
            ' mismatch and ends up "none" either way.
            If Target.Style.Series.Gradient IsNot Nothing AndAlso (IsPie And Not isPieGradient Or
                Not IsPie And isPieGradient) Then

                Gradient = "none"
            Else

                Gradient = Target.Style.Series.Gradient
            End If

            ' Only a Nothing stored value reaches this default, since the mismatch branch always
            ' yields "none".
            If Gradient Is Nothing Then
                If IsPie Then
                    Gradient = "roundedBevel"
                Else
                    Gradient = "glass"
                End If
            End If
        End Sub

#End Region

    End Class
End Namespace
