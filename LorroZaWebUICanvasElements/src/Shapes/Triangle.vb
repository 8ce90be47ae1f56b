' Abstract base for triangle shapes that adds a rotation value, starting at 0.
Imports LorroZa.Web.UI.Canvas.Design
Namespace Shapes
    Public MustInherit Class Triangle
        Inherits Shape
        Protected Sub New()
            Me.Rotation = 0
        End Sub

        <MapsToAttribute>
        Public Property Rotation As Integer


    End Class
End NameSpace
