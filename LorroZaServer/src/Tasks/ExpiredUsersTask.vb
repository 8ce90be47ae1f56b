' Every 15 minutes, deletes the users that GetExpiredUserIds reports for a 24-hour age. The ids
' are read in one transaction, then removed in batches of 50, each batch in its own transaction
' within a single session.
Imports LorroZa.Core
Imports LorroZa.Core.Security
Imports Sydatra.Core.Tasks
Imports Sydatra.Logging
Imports Sydatra.Data
Imports NHibernate

Namespace Tasks

Friend NotInheritable Class ExpiredUsersTask
    Private Const AGE_HRS As Integer = 24
    Private Const BLOCK_SIZE As Integer = 50

    Private Shared ReadOnly Log As ILog = LogManager.GetLogger(Of ExpiredUsersTask)()

    Private Sub New()
    End Sub

    Friend Shared Sub Start()
        Dim period As New TimeSpan(0, 15, 0)
        TaskManager.StartTimer(AddressOf DeleteExpiredUsers, Nothing, period)
        If Log.IsDebugEnabled Then Log.Debug("Task started!")
    End Sub

    Private Shared Sub DeleteExpiredUsers(state As Object)
        If Log.IsDebugEnabled Then Log.Debug("DeleteExpiredUsers invoked.")

        Using New CoreSession
            Dim userIDs As IList(Of Integer) = Nothing

            Using New CoreTransaction
                userIDs = User.GetExpiredUserIds(AGE_HRS)
            End Using

            ' Returns early when nothing is expired; Exit Sub still disposes the session.
            If userIDs.Count = 0 Then Exit Sub
            ' With 120 ids, i takes 0, 50 and 100, giving batches of 50, 50 and 20; an exception
            ' in any batch stops the remaining ones.
            For i As Integer = 0 To userIDs.Count - 1 Step BLOCK_SIZE
                Dim batch As Integer() = userIDs.Skip(i).Take(BLOCK_SIZE).ToArray
                If batch.Length > 0 Then
                    Using New CoreTransaction
                        Dim q As IQuery
                        ' A bulk HQL delete by id list, which runs against the database without
                        ' loading each User entity.
                        q = CurrentSession.CreateQuery("delete User where Id in (:ids)")
                        q.SetParameterList("ids", batch, NHibernateUtil.Int32)
                        q.Execute()
                    End Using
                End If
            Next
        End Using
    End Sub

End Class

End Namespace
