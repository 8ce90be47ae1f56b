' Loads, creates and saves resource folders through the folder service. The parent folder comes
' from the "parentId" request property, which OnGenerate puts on a new blank folder and OnCreate
' applies again just before the service call. Successful saves clear ResourceCache, and a
' successful create stores the new ID back on the target.
Imports LorroZa.Services.Resources
Imports LorroZa.Web.Shared.Modules.Resources
Imports LorroZa.Web.UI.FeatureSets

Namespace Resources

    Public Class FolderArbiter
        Inherits ArbiterIdOfGuid(Of FolderDTO, FolderUIO)

        Private _resourceFolderService As IResourceFolderService = New ResourceFolderServiceClient

        Private ReadOnly Property ParentId As Guid?
            Get
                Return Me.Properties.GetNullableGuid("parentId")
            End Get
        End Property

        Protected Overrides Function OnGenerate() As FolderDTO
            Return New FolderDTO With {
                .ParentID = ParentId
            }
        End Function

        Protected Overrides Function OnLoad() As FolderDTO
            Dim result As FolderDTO = Nothing
            Dim response As Sydatra.Services.ServiceResponse(Of FolderDTO) = Nothing

            If ID.HasValue Then
                response = _resourceFolderService.LoadFolder(ID.Value)

                If response.HasError Then
                    RuleViolationManager.Throw(response.Error)
                Else
                    result = response.Data
                End If
            End If

            Return result
        End Function

        Protected Overrides Sub OnCommit(dto As FolderDTO)
            Dim response As Sydatra.Services.ServiceResponse = _resourceFolderService.SaveFolder(dto)

            If response.HasError Then
                Me.Errors.AddError(response.Error)
            Else
                ResourceCache.Invalidate()
            End If

        End Sub

        Protected Overrides Sub OnCreate(dto As FolderDTO)
            ' Overwrites whatever ParentID the dto carries, so the parent always matches the
            ' request's "parentId" property rather than any edited value.
            dto.ParentID = ParentId

            Dim response As Sydatra.Services.ServiceResponse(Of Guid?) = _resourceFolderService.AddFolder(dto)

            If response.HasError Then
                Me.Errors.AddError(response.Error)
            Else
                ' The service returns a nullable GUID. On error the target's Id is left as it was
                ' and the error goes to Errors.
                InnerTarget.Id = response.Data
            End If
        End Sub

    End Class

End Namespace
