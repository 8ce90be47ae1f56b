' Holds the tag arbiter and two plain data shapes that relate folders to expressions. TagArbiter
' loads, saves and adds tags through an ITagService client made in its constructor. Save and add
' failures go to Errors, and a failed load yields Nothing. FolderExpressionUIO carries a folder's
' display data and an optional linked expression, while FolderExpressionAssignmentUIO pairs just a
' folder id with an optional expression id.
Imports LorroZa.Services.Expressions
Imports LorroZa.Services.Tags
Imports LorroZa.Web.UI.FeatureSets

Namespace Tags
Public Class FolderExpressionUIO
    Public Property ParentId As Integer?
    Public Property FolderId As Integer
    Public Property FolderIcon As String
    Public Property FolderName As String
    Public Property HasChildren As Boolean
    Public Property IsTab As Boolean
    Public Property ExpressionId As Guid?
    Public Property ExpressionName As String
End Class

Public Class TagArbiter
    Inherits ArbiterIdOfGuid(Of TagDTO, TagUIO)

    Private _tagService As ITagService

    Public Sub New()
        _tagService = New TagServiceClient
    End Sub

    Protected Overrides Function OnLoad() As TagDTO

        Dim dto As TagDTO = Nothing

        With _tagService.LoadTag(ID.Value)
            If Not .HasError Then dto = .Data
        End With

        Return dto

    End Function

    Protected Overrides Sub OnCommit(dto As TagDTO)

        With _tagService.SaveTag(dto)
            If .HasError Then Errors.AddError(.Error)
        End With

    End Sub

    Protected Overrides Sub OnCreate(dto As TagDTO)

        With _tagService.AddTag(dto)
            If .HasError Then
                Errors.AddError(.Error)
            Else
                ' A successful add stores the data returned by the service as the target's Id.
                InnerTarget.Id = .Data
            End If
        End With

    End Sub

End Class

Public Class FolderExpressionAssignmentUIO
    Public Property FolderId As Integer
    Public Property ExpressionId As Guid?
End Class
End Namespace
