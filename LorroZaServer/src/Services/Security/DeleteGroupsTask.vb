Imports Sydatra.Data
Imports Sydatra.Services.Tasks
Imports Sydatra.Server.Services.Tasks
Imports P = LorroZa.Core.Security
Imports PS = LorroZa.Services.Security

Namespace Services.Security
''' <summary>
''' Deletes the requested groups in the background; each group gets its own session and transaction,
''' so a group that is skipped or fails leaves the others to proceed.
''' </summary>
Friend NotInheritable Class DeleteGroupsTask
    Inherits ServiceTask

    Private ReadOnly Request As PS.DeleteGroupsRequest

    Private Sub New(req As PS.DeleteGroupsRequest)
        Request = req
    End Sub

    Friend Shared Function Run(req As PS.DeleteGroupsRequest) As TaskDTO
        Dim t As New DeleteGroupsTask(req)
        t.RunTask(AddressOf t.DeleteGroups, Nothing)
        Return New TaskDTO(t.Id)
    End Function

    Private Sub DeleteGroups(state As Object)
        ' Duplicate IDs collapse here, so each group is handled once and the step total equals the
        ' distinct count.
        Dim ids As New HashSet(Of Integer)(Request.GroupIDs)
        AddSteps(ids.Count)

        For Each groupID In ids
            Using New CoreSession
                DeleteGroup(groupID)
            End Using
            ' Advances even after a warning or a caught failure, so progress reaches the total.
            NextStep(1)
        Next
    End Sub

    Private Sub DeleteGroup(groupID As Integer)
        ' Declared outside the Try so the catch can name the group; it is still Nothing if the
        ' failure comes before the load.
        Dim name As String = Nothing
        Try
            Using New CoreTransaction
                Dim grp = P.Group.Load(groupID)
                If grp Is Nothing Then
                    AddWarn("Group ID {0} not found.", groupID)
                    Return
                End If
                name = grp.Name
                ' Built-in groups are never deleted; each Return in this block disposes the
                ' transaction without deleting, and the loop moves on to the next ID.
                If grp.IsBuiltIn Then
                    AddWarn(My.Resources.GROUP_IS_BUILT_IN, name)
                    Return
                End If
                ' With RemoveReferences set, groups are deleted even when access entries name them.
                If Not Request.RemoveReferences AndAlso P.Identity.IsReferencedByACE(groupID) Then
                    AddWarn("Skipped group with references: {0}", name)
                    Return
                End If
                SetInfo("Deleting '{0}' ...", name)
                grp.Delete()
            End Using
        Catch ex As ForeignKeyException
            ' A foreign-key failure becomes a warning rather than ending the task, so later groups
            ' are still deleted.
            Log.Warn("Failed to delete group!", ex)
            AddWarn(My.Resources.GROUP_IN_USE, name)
        End Try
    End Sub
End Class
End Namespace
