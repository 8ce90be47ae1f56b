Imports System.IO
Imports System.Threading
Imports Sydatra.Core.Licensing
Imports Sydatra.Core.Security
Imports Sydatra.Server.Services.Tasks
Imports Sydatra.Services.Contracts
Imports LorroZa.Server.Licensing
Imports LorroZa.Server.Services.Licensing
Imports LorroZa.Services.Licensing

''' <summary>
''' The program runs unlicensed: no licence key is applied, no licence is signed for it, and the licence server
''' (its stand-in) refuses. These are the licence service's answers and the licence tasks' refusals then.
''' </summary>
Public Class LicensingTests

    Public Sub New()
        Server.Init()
    End Sub

    ''' <summary>
    ''' Waits up to 15 seconds for the task to leave the active set and fails the test if it is
    ''' still running. It then returns the task's final status, so callers can check Failed and the
    ''' logged messages.
    ''' </summary>
    Private Shared Function WaitForTask(id As Guid) As Sydatra.Services.Tasks.TaskStatusDTO
        Assert.True(SpinWait.SpinUntil(Function() Not ServiceTask.IsTaskActive(id), 15000))
        Return ServiceTask.GetTask(id).GetTaskStatus()
    End Function

    <Fact>
    Public Sub AnUnsignedLicenceIsRefusedAndThePlatformStaysUnlicensed()
        ' A fresh file name under the temp folder keeps runs from sharing a licence file. The file
        ' is deleted at the end of the test.
        Dim licFile = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".lic")
        ' The licence names the platform's product ID but carries no signature, which is what the
        ' apply task rejects below.
        Dim doc = <license>
                      <issued>2026-01-01T00:00:00</issued>
                      <client id="client"/>
                      <instance id="instance"/>
                      <product id=<%= Platform.PRODUCT_ID.ToString() %> name="Platform"/>
                  </license>
        doc.Save(licFile)

        Using CurrentUser.AsSystem()
            ' Applying runs as a task and the client's answer holds only its ID, so the outcome is
            ' read from the finished task's status.
            Dim status = WaitForTask(New LicenseServiceClient().ApplyLicenses(New ImportRequest With {.FilePath = licFile}).Data.TaskID)

            Assert.True(status.Failed)
            Assert.Contains("The license is not signed.", status.Messages.Select(Function(m) m.Message))
            ' The refusal leaves the platform's product with no licence attached.
            Assert.Null(ProductRegistry.GetProduct(Platform.PRODUCT_ID).License)
        End Using
        File.Delete(licFile)
    End Sub

    <Fact>
    Public Sub UpdatingTheLicencesWithoutALicenceKeyIsRefused()
        Using CurrentUser.AsSystem()
            ' With no licence key applied, the update task ends failed with that message.
            Dim status = WaitForTask(UpdateLicensesTask.Run().TaskID)

            Assert.True(status.Failed)
            Assert.Contains("License key not applied.", status.Messages.Select(Function(m) m.Message))
        End Using
    End Sub

End Class
