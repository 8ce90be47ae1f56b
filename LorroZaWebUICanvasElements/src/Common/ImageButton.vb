' Declares an image button element whose constructor sets its size to 100 by 40, enables it, and
' names its component and script, with image, tooltip and click handler settable.
Namespace Common
    Public Class ImageButton : Inherits Element

        Public Sub New()
            Height = 40
            Width = 100
            Enabled = True
            ComponentName = "Image Button"
            ComponentScript = "PDJS.Canvas.Core.Common.ImageButton"
        End Sub

        ''' <summary>
        ''' Nothing until a handler is assigned.
        ''' </summary>
        Public Property OnClick As Action

        <LorroZa.Web.UI.MapsToAttributeAttribute>
        Public Property Enabled As Boolean
        Public Property ImageUrl As String
        Public Property Tooltip As String
    End Class
End Namespace
