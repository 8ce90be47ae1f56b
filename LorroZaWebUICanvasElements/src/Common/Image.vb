' Defines the Image canvas element, a clickable image with a URL, tooltip, border radius and
' enabled flag. A new image starts at 100 by 40 and enabled.
Namespace Common

  Public Class Image
    Inherits Element

    <MapsToAttribute>
    Public Property BorderRadius As String

    Public Property OnClick As Action

    <MapsToAttribute>
    Public Property Enabled As Boolean

    Public Property ImageUrl As String

    Public Property Tooltip As String

    Public Sub New()
      MyBase.Height = 40
      MyBase.Width = 100
      Me.Enabled = True
      Me.ComponentName = "Image"
      Me.ComponentScript = "PDJS.Canvas.Core.Common.Image"
    End Sub

  End Class

End Namespace
