' Declares a toolbox element for ImageButton whose constructor gives its base a caption, image
' file and group.
Imports LorroZa.Web.UI.Canvas.Design

Namespace Common

    Public Class ToolboxImageButton
        Inherits ToolBoxElementValidated(Of ImageButton)

        Public Sub New()
            MyBase.New("Image Button", "photo_landscape.png", "Common")
        End Sub
    End Class

End Namespace
