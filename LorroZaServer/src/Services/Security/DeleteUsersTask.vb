' Deletes a list of users as a tracked background task. Run builds the task, hands DeleteUsers to
' RunTask, and returns a TaskDTO carrying the task id. DeleteUsers gives each user its own
' CoreSession, and DeleteUser opens a CoreTransaction inside it. A user that cannot be deleted
' adds a warning to the task instead of stopping the batch.
Imports Sydatra.Data
Imports Sydatra.Services.Tasks
Imports Sydatra.Server.Services.Tasks
Imports P = LorroZa.Core.Security
Imports PS = LorroZa.Services.Security

Namespace Services.Security
Friend NotInheritable Class DeleteUsersTask
    Inherits ServiceTask

    Private ReadOnly Request As PS.DeleteUsersRequest

    Private Sub New(req As PS.DeleteUsersRequest)
        Request = req
    End Sub

    Friend Shared Function Run(req As PS.DeleteUsersRequest) As TaskDTO
        Dim t As New DeleteUsersTask(req)
        t.RunTask(AddressOf t.DeleteUsers, Nothing)
        Return New TaskDTO(t.Id)
    End Function

    Private Sub DeleteUsers(state As Object)

        ' Duplicate IDs collapse here, so each user is handled once and the step count matches the
        ' loop. For example, IDs {5, 5, 7} give two steps.
        Dim ids As New HashSet(Of Integer)(Request.UserIDs)
        AddSteps(ids.Count)

        For Each userID In ids
            Using New CoreSession
                DeleteUser(userID)
            End Using
            ' The step advances after the session closes, whether the user was deleted or skipped.
            NextStep(1)
        Next
    End Sub

    Private Sub DeleteUser(userID As Integer)
        ' The name is declared outside the Try so the ForeignKeyException handler can report it.
        ' It stays Nothing if the exception is raised before the name is read.
        Dim name As String = Nothing
        Try
            Using New CoreTransaction
                Dim user = P.User.Load(userID)
                If user Is Nothing Then
                    AddWarn("User ID {0} not found.", userID)
                    Return
                End If
                If user.IsCurrent Then
                    AddWarn(My.Resources.USER_DELETE_NOT_ALLOWED)
                    Return
                End If
                name = user.Name
                If Not Request.RemoveReferences AndAlso user.HasReferences Then
                    AddWarn("Skipped user with references: {0}", name)
                    Return
                End If
                SetInfo("Deleting '{0}' ...", name)
                user.Delete()
            End Using
        Catch ex As ForeignKeyException
            Log.Warn("Failed to delete user!", ex)
            AddWarn(My.Resources.USER_IN_USE, name)
        End Try
    End Sub
End Class
End Namespace
