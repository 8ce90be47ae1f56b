' Loads, saves and creates groups through the group service for the arbiter base class that calls
' these overrides. Service errors from save and create go into the arbiter's error list. A
' successful create stores the new group ID on the target.
Imports LorroZa.Services.Security
Imports LorroZa.Web.UI.FeatureSets
Namespace Security
    Public Class GroupArbiter
        Inherits Arbiter(Of GroupDTO, GroupUIO)

        Private _groupService As IGroupService = New GroupServiceClient

        Protected Overrides Function OnLoad() As GroupDTO
            Dim group As GroupDTO = Nothing
            ' Me.ID must have a value here, or reading Value throws. A failed load returns Nothing
            ' and records no error.
            Dim response = _groupService.LoadGroup(Me.ID.Value)

            If Not response.HasError Then
                group = response.Data
            End If
            Return group
        End Function

        Protected Overrides Sub OnCommit(dto As GroupDTO)
            Dim response = _groupService.SaveGroup(dto)

            If response.HasError Then
                Me.Errors.AddError(response.Error)
            End If
        End Sub

        Protected Overrides Sub OnCreate(dto As GroupDTO)
            Dim response = _groupService.AddGroup(dto)

            If response.HasError Then
                Me.Errors.AddError(response.Error)
            Else
                Me.Target.ID = response.Data
            End If
        End Sub


    End Class
End Namespace
