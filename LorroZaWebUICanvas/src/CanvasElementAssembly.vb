''' <summary>
''' Assembly-level marker attribute; ToolBox scans only assemblies carrying it when it looks for
''' toolbox item types.
''' </summary>
<AttributeUsage(AttributeTargets.Assembly)>
Public Class CanvasElementAssembly
    Inherits Attribute

    Public Sub New()
    End Sub
End Class
