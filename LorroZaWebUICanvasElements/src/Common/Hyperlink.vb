' Defines the Hyperlink canvas element and the toolbox entry that offers it under the "Common"
' group with the "link.png" icon.
Namespace Common

  Public Class Hyperlink
    Inherits Element

    Public Property OnClick As Action

    <MapsToAttribute>
    Public Property Enabled As Boolean

    Public Property Label As String = "Label"

    <MapsToAttribute>
    Public Property ForeColor As String

    <MapsToAttribute>
    Public Property FontSize As Integer

    <MapsToAttribute>
    Public Property FontName As String

    <MapsToAttribute>
    Public Property HoverForeColor As String

    <MapsToAttribute>
    Public Property TextAlignment As String = "center"

    Public Property Tooltip As String

    ''' <summary>
    ''' The constructor makes a new hyperlink an enabled 100 by 40 element in 20-point Arial. Label
    ''' and TextAlignment get their defaults from their initializers, and the constructor ties the
    ''' element to its component name and script path.
    ''' </summary>
    Public Sub New()
      MyBase.Height = 40
      MyBase.Width = 100
      Me.Enabled = True
      Me.ComponentName = "Hyperlink"
      Me.FontSize = 20
      Me.FontName = "Arial"
      Me.ComponentScript = "PDJS.Canvas.Core.Common.Hyperlink"
    End Sub

  End Class

  Public Class ToolboxHyperlink
    Inherits Design.ToolBoxElementValidated(Of Hyperlink)
    Public Sub New()
      MyBase.New("Hyperlink", "link.png", "Common")
    End Sub
  End Class

End Namespace
