' Edits an entity type's default document type through its id. Populate copies the current id and
' name from the target, GetClientInitData sends both to the client, and Save loads the document
' type for the stored id or clears it when the id is empty.
Imports Sydatra
Imports Sydatra.Core.Internals
Imports LorroZa.Models.Common
Imports LorroZa.Core

Namespace EntityTypes
    Public Class DefaultDocumentType
        Inherits Feature(Of EntityType)

        Public Property DocumentTypeId As Integer?

        ''' <summary>
        ''' The name is only read out to the client; Save works from the id alone.
        ''' </summary>
        Private Property DocumentTypeName As String

        Public Overrides Sub Populate()
            If Target.DefaultDocType IsNot Nothing Then
                DocumentTypeId = Target.DefaultDocType.Id
                DocumentTypeName = Target.DefaultDocType.Name
            End If
        End Sub

        Public Overrides Sub Save()
            If DocumentTypeId.HasValue Then
                Target.DefaultDocType = DocumentType.Load(DocumentTypeId.Value)
            Else
                Target.DefaultDocType = Nothing
            End If
        End Sub

        Public Overrides Function GetClientInitData() As Dictionary(Of String, Object)
            Return New Dictionary(Of String, Object) From
                    {
                {"documentTypeId", DocumentTypeId},
                {"documentTypeName", DocumentTypeName}
            }
        End Function

    End Class
End Namespace
