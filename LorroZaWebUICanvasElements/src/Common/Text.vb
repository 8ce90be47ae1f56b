' Canvas text element. Its style properties start with plain defaults: transparent colors, no
' border and centered alignment. The ones marked MapsToAttribute are meant to reach the rendered
' element. The constructor sets a 200 by 100 size, names the client script and marks the element
' as not creatable.
Imports LorroZa.Web.UI.Canvas

Namespace Common
    Public Class Text
        Inherits Element

        <MapsToAttribute()> Public Property BackgroundColor As String = "Transparent"
        <MapsToAttribute()> Public Property BorderColor As String = "Transparent"
        <MapsToAttribute()> Public Property BorderRadius As String = "0"
        <MapsToAttribute()> Public Property BorderStyle As String = "none"
        <MapsToAttribute()> Public Property BorderWidth As String = "1px"

        <MapsToAttribute()> Public Property VerticalAlignment As String = "center"
        <MapsToAttribute()> Public Property HorizontalAlignment As String = "center"
        <MapsToAttribute()> Public Property Padding As String = "0"
        ''' <summary>
        ''' Holds the text content. TextEditorFeature reads and writes it, and unlike the style
        ''' properties it has no MapsToAttribute.
        ''' </summary>
        Public Property at As String
        <MapsToAttribute()> Public Property TextColor As String

        Sub New()
            Width = 200
            Height = 100

            ComponentName = "Text"
            Me.ComponentScript = "PDJS.Canvas.Core.Common.Text"
            Me.IsCreatable = False
        End Sub

    End Class
End Namespace
