Namespace EntityTypes

    ''' <summary>
    ''' Edits one access control entry (AceUIO): the identity and its allowed and denied
    ''' permissions.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
    Public Class AceEditor
        Inherits UI.FeatureSets.MicroEditor

        Public Sub New()
            Script = "PDJS.Shared.Features.Editors.AceEditor"
        End Sub
    End Class

End Namespace
