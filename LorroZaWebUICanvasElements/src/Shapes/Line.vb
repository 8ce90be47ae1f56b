' Defines the line canvas element with its colour, weight and a shape, size and colour for each
' end cap. It also defines the toolbox entry for the line and the feature that edits it. The
' feature's Load copies the element's values into matching feature properties, and Save writes
' them back.
Imports LorroZa.Web.UI.Canvas.Design
Imports LorroZa.Web.UI.Canvas.Elements.Shapes.Editors
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Namespace Shapes

    Public Class Line
        Inherits Element


        ''' <summary>
        ''' The default line box is 200 wide by 15 high, much flatter than Shape's 150 by 150.
        ''' </summary>
        Public Sub New()
            Me.ComponentName = "Line"
            Me.ComponentScript = "PDJS.Canvas.Core.Shapes.Line"
            Me.Height = 15
            Me.Width = 200
            Me.IsCreatable = False
        End Sub

        <MapsToAttribute>
        Public Property LineColor As String

        <MapsToAttribute>
        Public Property LineWeight As Double = 1

        ''' <summary>
        ''' The two ends default to different caps: a circle at the start and a triangle at the end,
        ''' each 10 by 10.
        ''' </summary>
        <MapsToAttribute>
        Public Property StartCapShape As LineCapShape = LineCapShape.Circle

        <MapsToAttribute>
        Public Property StartCapWidth As Integer = 10

        <MapsToAttribute>
        Public Property StartCapHeight As Integer = 10


        <MapsToAttribute>
        Public Property StartCapColor As String

        <MapsToAttribute>
        Public Property EndCapShape As LineCapShape = LineCapShape.Triangle

        <MapsToAttribute>
        Public Property EndCapWidth As Integer = 10

        <MapsToAttribute>
        Public Property EndCapHeight As Integer = 10

        <MapsToAttribute>
        Public Property EndCapColor As String

    End Class

    Public Class ToolboxLine
        Inherits ToolBoxElementValidated(Of Line)
        Public Sub New()
            MyBase.New("Line", "shape_line.png", "Shapes")
        End Sub
    End Class

    <ResourceResolvers.ResourceAssignment(GetType(CanvasRx), "Line")>
    Public Class LineFeature
        Inherits Feature(Of Line)

        Public Sub New(context As TargetContext)
            MyBase.New(context)

        End Sub

        ''' <summary>
        ''' Order numbers restart at 1 for the start-cap set and again for the end-cap set, so
        ''' several properties share the same order value.
        ''' </summary>
        <Order(1)>
        <ColorEditor(DefaultId:="veldemex-theme-base-3-border-color")>
        Public Property LineColor As String

        ''' <summary>
        ''' LineWeight is a Double, but it is edited through an integer editor with a range of 0 to
        ''' 100.
        ''' </summary>
        <Order(2)>
        <IntegerEditor(MinValue:=0, MaxValue:=100)>
        Public Property LineWeight As Double

        <Order(1)>
        <LineCapStyleAttribute>
        Public Property StartCapShape As LineCapShape

        <Order(2)>
        <ColorEditor(DefaultId:="veldemex-theme-base-3-border-color")>
        Public Property StartCapColor As String

        <Order(3)>
        <IntegerEditor>
        Public Property StartCapHeight As Integer


        <Order(4)>
        <IntegerEditor>
        Public Property StartCapWidth As Integer

        <Order(1)>
        <LineCapStyleAttribute>
        Public Property EndCapShape As LineCapShape

        <Order(2)>
        <ColorEditor(DefaultId:="veldemex-theme-base-3-border-color")>
        Public Property EndCapColor As String

        <Order(3)>
        <IntegerEditor>
        Public Property EndCapHeight As Integer


        <Order(4)>
        <IntegerEditor>
        Public Property EndCapWidth As Integer


        ''' <summary>
        ''' Unlike RectangleFeature, this does not call the base Load. It copies all ten Line
        ''' properties itself, so a property added to Line also needs a line here, in Save, and a
        ''' matching feature property.
        ''' </summary>
        Public Overrides Sub Load()

            Me.LineColor = Me.Target.LineColor
            Me.LineWeight = Me.Target.LineWeight
            Me.EndCapColor = Me.Target.EndCapColor
            Me.EndCapHeight = Me.Target.EndCapHeight
            Me.EndCapShape = Me.Target.EndCapShape
            Me.EndCapWidth = Me.Target.EndCapWidth
            Me.StartCapColor = Me.Target.StartCapColor
            Me.StartCapHeight = Me.Target.StartCapHeight
            Me.StartCapShape = Me.Target.StartCapShape
            Me.StartCapWidth = Me.Target.StartCapWidth

        End Sub

        ''' <summary>
        ''' Writes back the same ten properties in the same order as Load. Any property missing here
        ''' would show in the editor but never reach the element.
        ''' </summary>
        Public Overrides Sub Save()

            Me.Target.LineColor = Me.LineColor
            Me.Target.LineWeight = Me.LineWeight
            Me.Target.EndCapColor = Me.EndCapColor
            Me.Target.EndCapHeight = Me.EndCapHeight
            Me.Target.EndCapShape = Me.EndCapShape
            Me.Target.EndCapWidth = Me.EndCapWidth
            Me.Target.StartCapColor = Me.StartCapColor
            Me.Target.StartCapHeight = Me.StartCapHeight
            Me.Target.StartCapShape = Me.StartCapShape
            Me.Target.StartCapWidth = Me.StartCapWidth

        End Sub
    End Class

End Namespace
