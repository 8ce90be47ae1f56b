' Toolbox element bound to the validated-element client script; its group may be omitted.
Imports LorroZa.Services.Canvas

Namespace Design
Public MustInherit Class ToolBoxElementValidated(Of T As Element)
    Inherits ToolBoxElement(Of T)

    Sub New(name As String, icon As String, Optional group As String = Nothing)
        MyBase.New(name, icon, group, "PDJS.Canvas.Design.ToolBox.ToolBoxElementValidated")
    End Sub
End Class
End Namespace
