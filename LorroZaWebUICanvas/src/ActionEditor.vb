''' <summary>
''' Micro-editor whose only setup is pointing Script at the client action editor.
''' </summary>
Public Class ActionEditor
    Inherits FeatureSets.MicroEditor

    Public Sub New()
        Script = "PDJS.Shared.Features.Editors.ActionEditor"
    End Sub
End Class
