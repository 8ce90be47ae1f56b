' Explorer content for a canvas form on an entity within a folder, exposing the form's document id
' as a string.
Imports Sydatra
Imports LorroZa.Core
Imports LorroZa.Core.Canvas

Namespace Explorer
    Public Class CanvasContent
        Inherits ExplorerContent(Of Core.Explorer.CanvasForm)

        Public Sub New(entity As EntityBase, folder As Core.Explorer.ExplorerFolder)
            MyBase.New(entity, folder)
        End Sub

        ReadOnly Property DocumentId As String
            Get
                Return Me.Form.Document.Id.ToString()
            End Get
        End Property

    End Class
End Namespace
