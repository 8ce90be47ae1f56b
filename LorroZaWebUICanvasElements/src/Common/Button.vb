' Defines the Button canvas element with its starting state: 30 high, 100 wide, enabled, labelled
' "Label", bound to a named client script. A toolbox entry places it in the "Common" group with
' its icon.
Imports LorroZa.Services.Canvas.Common
Imports LorroZa.Web.UI.Canvas.Design
Imports LorroZa.Web.UI.FeatureSets

Namespace Common
    Public Class Button
        Inherits Element
        Implements IButtonStyles

        Public Sub New()
            MyBase.New
            Height = 30
            Width = 100
            Enabled = True
            ComponentName = "Button"
            ComponentScript = "PDJS.Canvas.Core.Common.Button"
        End Sub

        <MapsToAttribute()>
        Public Property Enabled As Boolean
        <MapsToAttribute()>
        Public Property Image As String
        Public Property Label As String = "Label"
        Public Property OnClick As Action
        ''' <summary>
        ''' Created per instance so style features can write into Styles and its state groups
        ''' without a null check.
        ''' </summary>
        Public Property Styles As New ButtonStyles Implements IButtonStyles.Styles
        Public Property Tooltip As String
    End Class

    Public Class ToolboxButton
        Inherits ToolBoxElementValidated(Of Button)
        Public Sub New()
            MyBase.New("Button", "button_ok.png", "Common")
        End Sub
    End Class
End Namespace
