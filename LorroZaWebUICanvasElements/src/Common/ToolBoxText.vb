Imports LorroZa.Web.UI.Canvas.Design

Namespace Common
    Public Class ToolBoxText
        Inherits ToolBoxElementValidated(Of Common.Text)

        Public Sub New()
            ' The class adds no members, so its whole setup is these three base-constructor
            ' arguments.
            MyBase.New("Text", "text.png", "Common")

        End Sub
    End Class
End Namespace
