' Plain argument bundle for a Canvas request; entityId and refresh are nullable, so either may be
' absent.
Imports LorroZa.Client.Shared

Namespace Canvas
    Public Structure GetCachedDataArgs
        Public entityId As Integer?
        Public documentId As Guid
        Public elementId As Guid
        Public refresh As Boolean?
        Public values As Dictionary(Of String, Object)
    End Structure
End Namespace
