Imports Sydatra.Core.Security
Imports LorroZa.Core.Jobs
Imports LorroZa.Services.Jobs

''' <summary>
''' Scheduled jobs through the client of LorroZaServices. The jobs module is licensed and no licence is applied here, so the
''' service answers as it does unlicensed.
''' </summary>
Public Class JobServiceTests

    Public Sub New()
        Server.Init()
    End Sub

    <Fact>
    Public Sub TheScheduledJobsTileIsToldTheJobsModuleIsUnlicensed()
        Using CurrentUser.AsUser("admin")
            Dim resp = DirectCast(New JobServiceClient(), IJobService).IsLicensed()

            Assert.False(resp.HasError, resp.Error?.Message)
            Assert.False(resp.Data)
        End Using
    End Sub

    <Fact>
    Public Sub AddingAJobAnswersNotLicensedAndStoresNothing()
        Using CurrentUser.AsUser("admin")
            Dim resp = New JobServiceClient().AddJob(New AddJobDTO With {.Name = "Nightly", .ScriptID = Guid.NewGuid(),
                .Schedule = New JobScheduleDTO With {.Recurrence = Recurrence.Daily, .Hour = 2}})

            Assert.True(resp.HasError)
            Assert.Equal(CInt(IJobService.Error.NotLicensed), resp.Error.Code)
            Using New DataSession()
                Assert.Empty(Job.List())
            End Using
        End Using
    End Sub

End Class
