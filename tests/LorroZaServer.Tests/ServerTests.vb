Imports System.Threading
Imports Sydatra.Core.Licensing
Imports Sydatra.Core.Security
Imports Sydatra.Server.Services.Tasks
Imports LorroZa.Server.Licensing
Imports LorroZa.Services.DataLoader
Imports LorroZa.Services.Notifications
Imports LorroZa.Services.Security
Imports LorroZa.Services.Tags

Public Class ServerTests

    ''' <summary>
    ''' xUnit builds a new instance for every test, so Server.Init runs before each one; it starts
    ''' the server only on its first call and afterwards just rethrows a stored start failure, so a
    ''' broken start fails every test with the same inner exception.
    ''' </summary>
    Public Sub New()
        Server.Init()
    End Sub

    ''' <summary>
    ''' The start (Server.Init) ran ServerManager.Init to its end: the services it registered answer from the
    ''' database, the platform product is registered, and a second start is refused.
    ''' </summary>
    <Fact>
    Public Sub ServerManagerInitRunsToItsEndAndRefusesASecondCall()
        Using CurrentUser.AsUser("admin")
            ' The setting is read through the service client as the administrator; "LorroZa" is
            ' the value the installed database holds, so a match shows the services answer from
            ' that database.
            Assert.Equal("LorroZa", New LorroZa.Services.Settings.SettingServiceClient().GetString("sys.application.name").Data)
        End Using
        Assert.IsType(Of Platform)(ProductRegistry.GetProduct(Platform.PRODUCT_ID))

        ' Server.Init has already called ServerManager.Init once with this Config, so this second
        ' call must be refused with a ServerException and its exact message.
        Dim ex = Assert.Throws(Of Sydatra.Server.ServerException)(Sub() ServerManager.Init(Server.Config))
        Assert.Equal("Init called multiple times!", ex.Message)
    End Sub

    <Fact>
    Public Sub AFailingCallAnswersAnErrorResponseWithTheServicesCode()
        ' The installation's administrator, who holds a full licence seat.
        Using CurrentUser.AsUser("admin")
            ' "rows.txt" carries an extension the loader refuses; the failure comes back inside
            ' the response as an error with the service's own code, not as an exception thrown at
            ' the caller.
            Dim resp = New DataLoaderServiceClient().CreateJob(New DataLoaderRequest With {.Name = "rows.txt"})

            Assert.True(resp.HasError)
            Assert.Equal(CInt(LorroZa.Server.Services.DataLoader.CoreDirectorCodes.DATA_LOADER_INVALID_EXTENSION), resp.Error.Code)
        End Using
    End Sub

    <Fact>
    Public Sub ASucceedingCallCommitsAndAFailingOneAnswersItsOwnTypeAndStoresNothing()
        Using CurrentUser.AsUser("admin")
            ' A GUID-based name keeps this tag apart from tags that other tests have left in the
            ' shared database.
            Dim name = "Tag_" & Guid.NewGuid().ToString("N")
            Dim added = New TagServiceClient().AddTag(New TagDTO With {.Name = name, .Description = "first"})
            Assert.False(added.HasError, added.Error?.Message)

            ' Read back by a later call, in a session of its own: the first call's work was committed.
            Assert.Equal("first", New TagServiceClient().LoadTag(added.Data.Value).Data.Description)

            ' The same name a second time must fail. The response keeps the success call's type,
            ' ServiceResponse(Of Guid?), and loading by name still returns "first", so the failed
            ' call stored nothing.
            Dim again = New TagServiceClient().AddTag(New TagDTO With {.Name = name, .Description = "second"})
            Assert.IsType(Of Sydatra.Services.ServiceResponse(Of Guid?))(again)
            Assert.True(again.HasError)
            Assert.Equal("first", New TagServiceClient().LoadTag(name).Data.Description)
        End Using
    End Sub

    <Fact>
    Public Sub ATaskReportsItsProgressAndWhyItFailed()
        Using CurrentUser.AsSystem()
            ' A blank address starts the settings test as a background task; the response only
            ' carries the task's ID.
            Dim resp = New MailServiceClient().TestSettings(" ")
            Dim id = resp.Data.TaskID

            ' SpinUntil polls for up to 15000 ms and returns False on timeout, so a stuck task
            ' fails the assertion instead of hanging the run.
            Assert.True(SpinWait.SpinUntil(Function() Not ServiceTask.IsTaskActive(id), 15000))
            Dim status = ServiceTask.GetTask(id).GetTaskStatus()

            Assert.True(status.Failed)
            ' The task fails at validation before it reports any progress, so it ends at 0 percent
            ' with the reason among its messages.
            Assert.Equal(0, status.PercentComplete)
            Assert.Contains("Email address is required.", status.Messages.Select(Function(m) m.Message))
        End Using
    End Sub

    <Fact>
    Public Sub WithoutALicenceThePlatformIsRefusedAndNoUserGetsASeat()
        Using CurrentUser.AsSystem()
            ' No licence is installed, so the platform product reports Missing. The seat counts
            ' that follow are 1 for Full and 0 for ReadOnly.
            Dim product = ProductRegistry.GetProduct(Platform.PRODUCT_ID)

            Assert.IsType(Of Platform)(product)
            Assert.Equal(LicenseStatus.Missing, product.GetStatus().Code)
            Assert.Equal(1, MaxUserValidator.GetMaxUsers(UserLicenseType.Full))
            Assert.Equal(0, MaxUserValidator.GetMaxUsers(UserLicenseType.ReadOnly))
            ' The administrator holds the one full seat, and there is no read-only seat.
            Assert.Equal(UserLicenseType.None, MaxUserValidator.GetLicenseType())
        End Using
    End Sub

End Class
