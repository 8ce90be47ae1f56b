Imports Sydatra.Services.Tasks
Imports Sydatra.Data
Imports LorroZa.Core.Security


Namespace Services.Security
    ''' <summary>
    ''' Synchronizes users with their domain settings. OnLogin and OnRegister run inline inside
    ''' their own session and transaction, while the Run overloads start background work through
    ''' RunTask and return the task id.
    ''' </summary>
    Friend NotInheritable Class SyncUserTask
        Inherits SyncTask

        ''' <summary>
        ''' Private, so instances come only from the shared members of this class.
        ''' </summary>
        Private Sub New()
            MyBase.New()
        End Sub


        ''' <summary>
        ''' Syncs only when settings exist, are enabled and ask for sync at login.
        ''' </summary>
        Friend Shared Sub OnLogin(user As User)
            Using New CoreSession()
                Using New CoreTransaction()
                    Dim task As New SyncUserTask()

                    Dim settings = task.GetSettings(user)

                    If settings IsNot Nothing AndAlso settings.IsEnabled Then
                        If settings.UserSyncAtLogin Then
                            task.SyncUser(user, settings)
                        End If
                    End If
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Unlike OnLogin, this ignores UserSyncAtLogin and needs only enabled settings.
        ''' </summary>
        Friend Shared Sub OnRegister(user As User)
            Using New CoreSession()
                Using New CoreTransaction()
                    Dim task As New SyncUserTask()

                    Dim settings = task.GetSettings(user)

                    If settings IsNot Nothing AndAlso settings.IsEnabled Then
                        task.SyncUser(user, settings)
                    End If
                End Using
            End Using
        End Sub


        ''' <summary>
        ''' The returned TaskDTO carries the task Id so the caller can track the background run.
        ''' </summary>
        Friend Shared Function Run(id As Integer) As TaskDTO
            Dim task As New SyncUserTask()

            task.RunTask(AddressOf task.SyncSingleUserTask, id)

            Return New TaskDTO(task.Id)
        End Function

        Friend Shared Function Run() As TaskDTO
            Dim task As New SyncUserTask()

            task.RunTask(AddressOf task.SyncUsersTask, Nothing)

            Return New TaskDTO(task.Id)
        End Function


        Private Sub SyncSingleUserTask(state As Object)

            ' State must be a boxed Integer, and any other value makes DirectCast throw.
            Dim userId As Integer = DirectCast(state, Integer)

            Using New CoreSession
                Using New CoreTransaction()
                    Dim usr = User.Load(userId)

                    ' A missing user is the only case here that marks the task Failed. The checks
                    ' below only add warnings and return.
                    If usr Is Nothing Then
                        Me.AddError("User not found.")
                        Me.Failed = True

                        Return
                    End If

                    Me.SetInfo("Synchronizing {0} ...", usr.Name)

                    If String.IsNullOrWhiteSpace(usr.DomainName) Then
                        Me.AddWarn("User is not in a domain: {0}", usr.Name)

                        Return
                    End If

                    Dim settings = Me.GetSettings(usr)

                    If settings Is Nothing Then
                        Me.AddWarn("Domain not configured: {0}", usr.GetDomainName())

                        Return
                    End If

                    If Not settings.IsEnabled Then
                        Me.AddWarn("Domain synchronization disabled: {0}", settings.DomainName)

                        Return
                    End If

                    ' The task is marked Failed when SyncUser reports false.
                    If Not Me.SyncUser(usr, settings) Then
                        Me.Failed = True
                    End If
                End Using
            End Using

        End Sub

        ''' <summary>
        ''' IDs are read in one short transaction, and then each user is loaded and synced in its
        ''' own transaction.
        ''' </summary>
        Private Sub SyncUsersTask(state As Object)

            Me.SetInfo("Synchronizing all users ...")

            Using New CoreSession()
                Dim ids = New List(Of Integer)()

                Using New CoreTransaction
                    ids.AddRange(User.ListIDs())
                End Using

                ' One step for each ID, advanced at the top of the loop, so skipped users still
                ' count toward progress.
                Me.AddSteps(ids.Count)

                For Each userId As Integer In ids
                    Me.NextStep(1)

                    Using New CoreTransaction()
                        Dim usr = User.Load(userId)

                        ' Users deleted since the ID list was read are passed over without a
                        ' warning.
                        If usr Is Nothing Then Continue For

                        If String.IsNullOrWhiteSpace(usr.DomainName) Then Continue For

                        Dim settings = Me.GetSettings(usr)

                        If settings Is Nothing Then Continue For

                        If Not settings.IsEnabled Then Continue For
                        ' Domains whose sync failed earlier in this run are skipped. For example,
                        ' if the first user of domain A fails, later A users are not tried while
                        ' other domains continue.
                        If Me.Skip.Contains(settings.DomainName) Then Continue For

                        If Not Me.SyncUser(usr, settings) Then
                            Me.Skip.Add(settings.DomainName)
                        End If
                    End Using
                Next
            End Using

        End Sub

    End Class

End Namespace
