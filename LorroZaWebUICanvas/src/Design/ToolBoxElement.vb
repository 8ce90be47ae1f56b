' Base toolbox entry for element type T, creating one default instance on demand and falling back
' to the standard element script when none is given.
Imports LorroZa.Services.Canvas

Namespace Design
Public MustInherit Class ToolBoxElement(Of T As Element)
    Inherits ToolBoxItem

    Private m_instance As T = Nothing
    Public ReadOnly Property Instance As T
        Get
            EnsureInstance()
            Return m_instance
        End Get
    End Property

    Public Sub EnsureInstance()
        If m_instance Is Nothing Then
            ' T needs a public parameterless constructor; the instance is created once, then
            ' reused.
            m_instance = Activator.CreateInstance(Of T)()
        End If
    End Sub

    Sub New(name As String, icon As String, group As String, Optional script As String = Nothing)
        MyBase.New(name, icon, group, If(script, "CanvasJS.Design.ToolBoxElement"), "pdjs")
    End Sub
End Class
End Namespace
