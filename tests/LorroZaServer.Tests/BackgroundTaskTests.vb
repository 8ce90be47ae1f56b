Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports Sydatra.Core.Security
Imports LorroZa.Core.Settings
Imports LorroZa.Server.Tasks

''' <summary>
''' The background tasks that ServerManager.Init starts on timers: each run here is the call its timer makes,
''' on the installed database.
''' </summary>
Public Class BackgroundTaskTests

    ''' <summary>
    ''' Every test instance calls Server.Init before any task runs.
    ''' </summary>
    Public Sub New()
        Server.Init()
    End Sub

    ''' <summary>
    ''' Calls the method that the task's Start hands to its timer, as the system user that ServerManager.Init
    ''' starts the timers as.
    ''' </summary>
    Private Shared Sub RunTimerCallback(task As Type, method As String)
        ' The method searched for is a non-public Shared one that takes a single Object, the shape
        ' of a TimerCallback. If the name or signature does not match, GetMethod gives Nothing and
        ' CreateDelegate throws, which fails the test.
        Dim callback = CType([Delegate].CreateDelegate(GetType(TimerCallback), task.GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Static, Nothing, {GetType(Object)}, Nothing)), TimerCallback)
        Using CurrentUser.AsSystem()
            ' The state passed is Nothing, because the callback is called directly here rather
            ' than from a timer.
            callback.Invoke(Nothing)
        End Using
    End Sub

    ''' <summary>
    ''' Each count runs in its own session, so it sees what the task committed. The query must take
    ''' a parameter named "key", and its COUNT result is converted with CInt.
    ''' </summary>
    Private Shared Function Count(sql As String, key As String) As Integer
        Using New DataSession
            Return CInt(CurrentSession.CreateSQLQuery(sql).SetString("key", key).UniqueResult())
        End Using
    End Function

    <Fact>
    Public Sub AnUnverifiedUserOlderThanADayIsDeletedAndANewerOneKept()
        ' The unique prefix keeps these two identities apart from any other row with a similar
        ' name.
        Dim key = "expired" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Using New DataSession
            Dim insert = "INSERT INTO [dbo].[Identity] ([IdentityType], [Name], [IsVerified], [CreatedDate]) VALUES (0, :name, 0, :created)"
            ' One row was created 25 hours ago and the other 1 hour ago, one on each side of the
            ' one-day limit. Both are unverified (IsVerified 0).
            CurrentSession.CreateSQLQuery(insert).SetString("name", key & ".old").SetDateTime("created", Date.Now.AddHours(-25)).ExecuteUpdate()
            CurrentSession.CreateSQLQuery(insert).SetString("name", key & ".new").SetDateTime("created", Date.Now.AddHours(-1)).ExecuteUpdate()
        End Using

        RunTimerCallback(GetType(ExpiredUsersTask), "DeleteExpiredUsers")

        Const users = "SELECT COUNT(*) FROM [dbo].[Identity] WHERE [Name] = :key"
        Assert.Equal(0, Count(users, key & ".old"))
        Assert.Equal(1, Count(users, key & ".new"))
    End Sub

    <Fact>
    Public Sub ATransientStateOlderThanTheSettingsAgeIsDeletedAndAFreshOneKept()
        Dim key = Guid.NewGuid().ToString("N")
        Using New DataSession
            ' The age is used in minutes. It must be above 0, or the old row, changed age + 5
            ' minutes ago, and the fresh row could not be told apart.
            Dim age = SystemSetting.GetIntegerValue("core.query.transient.age")
            Assert.True(age > 0)
            Dim insert = "INSERT INTO [dbo].[Transient_State] ([ViewID], [ViewStateID], [StateType], [CreatedDate], [ChangedDate]) VALUES (1, :key, 1, :created, :changed)"
            ' Both rows share a CreatedDate of twice the age ago, so only ChangedDate separates
            ' them. With an age of 30, the old row was changed 35 minutes ago and the fresh row
            ' now.
            CurrentSession.CreateSQLQuery(insert).SetString("key", key & ".old").SetDateTime("created", Date.Now.AddMinutes(-2 * age)) _
                .SetDateTime("changed", Date.Now.AddMinutes(-age - 5)).ExecuteUpdate()
            CurrentSession.CreateSQLQuery(insert).SetString("key", key & ".new").SetDateTime("created", Date.Now.AddMinutes(-2 * age)) _
                .SetDateTime("changed", Date.Now).ExecuteUpdate()
        End Using

        RunTimerCallback(GetType(ExpireTransientsTask), "ExpireTransients")

        Const states = "SELECT COUNT(*) FROM [dbo].[Transient_State] WHERE [ViewStateID] = :key"
        Assert.Equal(0, Count(states, key & ".old"))
        Assert.Equal(1, Count(states, key & ".new"))
    End Sub

    <Fact>
    Public Sub AWorkFileCreatedMoreThanADayAgoIsDeletedAndANewOneKept()
        Dim uploads, sharedFolder As String
        Using New DataSession
            uploads = SystemSetting.GetWorkDirectory("Uploads")
            sharedFolder = SystemSetting.GetSharedFolder()
        End Using
        ' The old file sits in a subfolder, so its removal shows that the cleanup goes below the
        ' top of Uploads.
        Dim old = Path.Combine(uploads, "sub", Guid.NewGuid().ToString("N") & ".old")
        ' A second old file in the shared folder shows that this folder is cleaned as well.
        Dim sharedOld = Path.Combine(sharedFolder, Guid.NewGuid().ToString("N") & ".old")
        Dim fresh = Path.Combine(uploads, Guid.NewGuid().ToString("N") & ".new")
        For Each file In {old, sharedOld, fresh}
            Directory.CreateDirectory(Path.GetDirectoryName(file))
            IO.File.WriteAllText(file, "work")
        Next
        ' Mono on Linux reads a file's creation time as the earlier of its last write and status change, and
        ' sets none: the last write dates the file.
        IO.File.SetLastWriteTime(old, Date.Now.AddDays(-2))
        IO.File.SetLastWriteTime(sharedOld, Date.Now.AddDays(-2))

        Try
            ' The task runs after the files are dated, so it sees two files two days old and one
            ' just written.
            RunTimerCallback(GetType(WorkCleanupTask), "DeleteFiles")

            Assert.False(IO.File.Exists(old))
            Assert.False(IO.File.Exists(sharedOld))
            Assert.True(IO.File.Exists(fresh))
        Finally
            IO.File.Delete(fresh)
        End Try
    End Sub

End Class
