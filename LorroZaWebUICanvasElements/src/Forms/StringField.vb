' Defines a text field element with a multi-line flag and a placeholder. Its feature edits only
' the multi-line flag, copying it from the target in Load and back in Save, so Placeholder and
' Value are handled elsewhere.
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Forms
    ' StringField
    'CRUD, Multi line Flag, Placeholder

    Public Class StringField
        Inherits ExtensionField
        Implements ITextInputField

        <MapsToAttribute>
        Public Property MultiLine As Boolean = False


        <MapsToAttribute>
        Public Property Placeholder As String Implements ITextInputField.Placeholder
        Public Property Value As String


        ''' <summary>
        ''' Height is 50, but unlike Int64Field no MaxHeight is set, so the element keeps no upper
        ''' height limit from this constructor.
        ''' </summary>
        Public Sub New()
            Me.ComponentName = "String Field"
            Me.ComponentScript = "PDJS.Canvas.Core.Forms.StringField"
            Me.Height = 50

        End Sub
    End Class

    ' StringFieldFeature
    ' MultiLine
    <ResourceAssignment(GetType(CanvasRx), "StringField")>
    Public Class StringFieldFeature
        Inherits Feature(Of StringField)

        Public Sub New(context As TargetContext)
            MyBase.New(context)
        End Sub

        ''' <summary>
        ''' Private backing store for the locked MultiLine editor; the public property only passes
        ''' values through to it.
        ''' </summary>
        Private Property _MultiLine As Boolean
        <Lock>
        <BooleanEditor>
        Public Property MultiLine() As Boolean
            Set(value As Boolean)
                _MultiLine = value
            End Set
            Get
                Return _MultiLine
            End Get
        End Property

        Public Overrides Sub Load()
            MultiLine = Target.MultiLine
        End Sub
        Public Overrides Sub Save()
            Target.MultiLine = MultiLine
        End Sub


    End Class
End Namespace
