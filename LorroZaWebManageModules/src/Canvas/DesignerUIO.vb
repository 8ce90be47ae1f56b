' Carries a canvas Document with the ids and display names of its document type, entity type,
' extension and folder, whose nullable ids may be absent, plus file-based and list-based flags.
Imports LorroZa.Web.UI.Canvas

Namespace Canvas
    Public NotInheritable Class DesignerUIO
        Public Property Document As Document
        Public Property DocumentTypeId As Integer?
        Public Property DocumentTypeName As String
        Public Property EntityTypeId As Integer?
        Public Property EntityTypeName As String
        Public Property ExtensionId As Integer?
        Public Property ExtensionName As String
        Public Property FolderId As Integer?
        Public Property FolderName As String
        Public Property IsFileBased As Boolean
        Public Property IsListBased As Boolean
    End Class
End Namespace
