''' <summary>
''' Holds a canvas result's script alerts and script errors, each paired with its own Boolean flag.
''' </summary>
Public Class CanvasResponse

    Public Property ScriptAlerts As ScriptAlerts
    Public Property ScriptErrors As ScriptErrors

    Public Property HasScriptAlerts As Boolean
    Public Property HasScriptErrors As Boolean

End Class
