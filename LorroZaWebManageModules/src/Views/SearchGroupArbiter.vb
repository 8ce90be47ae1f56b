' Links the search group editor to its service. OnGenerate builds an unsaved group from the
' entityTypeId and documentTypeId properties. OnCreate adds that group and copies the new key into
' InnerTarget.Id, and OnCommit saves later edits.
Imports LorroZa.Services.Extensions
Imports LorroZa.Web.UI.FeatureSets

Namespace Views

Public Class SearchGroupArbiter
    Inherits ArbiterIdOfGuid(Of SearchGroupDTO, SearchGroupUIO)

    Private _searchGroupService As ISearchGroupService = New SearchGroupServiceClient()

    Protected Overrides Function OnGenerate() As SearchGroupDTO
        ' ID stays Nothing until OnCreate stores the key returned by AddGroup, and a missing
        ' property leaves its type ID Nothing.
        Return New SearchGroupDTO With {
            .ID = Nothing,
            .EntTypeID = Properties.GetValue(Of Integer?)("entityTypeId"),
            .DocTypeID = Properties.GetValue(Of Integer?)("documentTypeId")
        }
    End Function

    Protected Overrides Function OnLoad() As SearchGroupDTO
        Dim data As SearchGroupDTO = Nothing
        Dim response = _searchGroupService.LoadGroup(ID)

        If response.HasError Then
            ' Unlike commit and create, a load failure is raised through RuleViolationManager
            ' instead of being collected in Errors.
            RuleViolationManager.Throw(response.Error)
        Else
            data = response.Data
        End If

        Return data
    End Function

    Protected Overrides Sub OnCommit(dto As SearchGroupDTO)
        Dim response = _searchGroupService.SaveGroup(dto)

        If response.HasError Then
            Errors.AddError(response.Error)
        End If
    End Sub

    Protected Overrides Sub OnCreate(dto As SearchGroupDTO)
        Dim response = _searchGroupService.AddGroup(dto)
        If response.HasError Then
            Errors.AddError(response.Error)
        Else
            InnerTarget.Id = response.Data
        End If
    End Sub

End Class
End Namespace
