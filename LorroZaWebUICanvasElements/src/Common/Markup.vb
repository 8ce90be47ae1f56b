' Defines the Markup canvas element and its toolbox entry. The element holds a markup string along
' with scrolling, padding, background and border settings, all kept as strings.
Namespace Common

  Public Class Markup
    Inherits Element

    Public Property Markup As String

    <MapsToAttribute>
    Public Property Scrolling As String

    <MapsToAttribute>
    Public Property Padding As String

    <MapsToAttribute>
    Public Property BackgroundColor As String

    <MapsToAttribute>
    Public Property BorderColor As String

    <MapsToAttribute>
    Public Property BorderStyle As String

    <MapsToAttribute>
    Public Property BorderWidth As String


    ''' <summary>
    ''' A new element is a 300 by 100 box with border style "none", a "1px" border width, zero
    ''' padding, no scrolling and empty markup. IsCreatable is set to False.
    ''' </summary>
    Public Sub New()
      MyBase.Height = 100
      MyBase.Width = 300
      Me.BorderStyle = "none"
      Me.BorderWidth = "1px"
      ' Markup starts as an empty string, not Nothing, so a feature loading it gets text.
      Me.Markup = ""
      Me.Padding = "0"
      Me.Scrolling = "none"
      Me.ComponentName = "Markup"
      Me.ComponentScript = "PDJS.Canvas.Core.Common.Markup"
      Me.IsCreatable = False
    End Sub
  End Class

  Public Class ToolBoxMarkup
    Inherits Design.ToolBoxElementValidated(Of Markup)

    Public Sub New()
      MyBase.New("Markup", "html_tag.png", "Common")
    End Sub
  End Class

End Namespace
