' Toolbox action for images that passes a new default Image to its script as the "Template"
' parameter.
Namespace Common

  Public Class ImageAction
    Inherits Design.ToolBoxAction

    Public Sub New()
      MyBase.New("Image", "photo_landscape.png", "Common", "PDJS.Canvas.Design.ToolBox.ImageAction")
      Me.Parameters.Add("Template", New Image)
    End Sub

  End Class

End Namespace
