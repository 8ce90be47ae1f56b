Imports LorroZa.Services.Notifications
Imports LorroZa.Web.Manage.Modules.Tiles
Imports Sydatra.Services
Imports Sydatra.Services.Tasks

''' <summary>
''' The Mail Queue tile raises its notice from the count of queued messages that the mail service gives.
''' </summary>
Public Class TileTests

    Public Class FakeMailService
        Implements IMailService

        ''' <summary>
        ''' Shared because the locator is given the type rather than an instance, so the test can
        ''' set the count only through the type; the value persists between tests.
        ''' </summary>
        Public Shared Count As Long

        ''' <summary>
        ''' Answers only the count. Every other member throws NotSupportedException, so the tile
        ''' passes only if it calls nothing else on the service.
        ''' </summary>
        Public Function GetMailRequestCount() As ServiceResponse(Of Long) Implements IMailService.GetMailRequestCount
            Return New ServiceResponse(Of Long)(Count)
        End Function

        Public Function LoadSettings() As ServiceResponse(Of MailServerSettingsDTO) Implements IMailService.LoadSettings
            Throw New NotSupportedException()
        End Function

        Public Function SaveSettings(settings As MailServerSettingsDTO) As ServiceResponse Implements IMailService.SaveSettings
            Throw New NotSupportedException()
        End Function

        Public Function TestSettings(sendTo As String) As ServiceResponse(Of TaskDTO) Implements IMailService.TestSettings
            Throw New NotSupportedException()
        End Function

        Public Function DeleteMailRequest(requestId As Guid) As ServiceResponse Implements IMailService.DeleteMailRequest
            Throw New NotSupportedException()
        End Function

        Public Function DeleteAllMailRequests() As ServiceResponse Implements IMailService.DeleteAllMailRequests
            Throw New NotSupportedException()
        End Function

        Public Function RetryMailRequest(requestId As Guid) As ServiceResponse Implements IMailService.RetryMailRequest
            Throw New NotSupportedException()
        End Function

        Public Function RetryAllMailRequests() As ServiceResponse Implements IMailService.RetryAllMailRequests
            Throw New NotSupportedException()
        End Function
    End Class

    ''' <summary>
    ''' A shared constructor runs once, before the class is first used, so the registration holds
    ''' for every test in the class.
    ''' </summary>
    Shared Sub New()
        ServiceLocator.RegisterService(GetType(IMailService), GetType(FakeMailService))
    End Sub

    <Fact>
    Public Sub QueuedMessagesRaiseTheNoticeAndAnEmptyQueueNone()
        ' A count of 0 must leave the tile with no notice at all.
        FakeMailService.Count = 0
        Dim tile As New MailTile
        tile.UpdateState()
        Assert.Empty(tile.Notifications)

        ' Any nonzero count, here 3, raises the notice. The same tile is updated again, and it
        ' ends up with exactly that one message, compared word for word.
        FakeMailService.Count = 3
        tile.UpdateState()
        Assert.Equal({"There are messages in the mail queue which failed delivery."}, tile.Notifications)
    End Sub

End Class
