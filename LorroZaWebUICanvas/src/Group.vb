''' <summary>
''' Element grouping other elements by string reference, bound to the group client model.
''' </summary>
Public Class Group
    Inherits Element

    <MapsToAttribute>
    Public Property Elements() As New List(Of String)
    Public Sub New()
        Me.ComponentName = "Group"
        Me.ComponentScript = "CanvasJS.GroupModel"
    End Sub

End Class
