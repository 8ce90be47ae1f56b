Imports Sydatra.Data
Imports Sydatra.Server.Services
Imports Sydatra.Server.Services.Tasks
Imports Sydatra.Services
Imports Sydatra.Services.Tasks
Imports LorroZa.Core.Notifications
Imports LorroZa.Services.Notifications

Namespace Services.Notifications

	Friend NotInheritable Class MailService
		Inherits ServiceHost(Of IMailService, MailService)
		Implements IMailService

		<SessionOperation()>
		Friend Function LoadSettings() As ServiceResponse(Of MailServerSettingsDTO) Implements IMailService.LoadSettings
			Dim settings = MailServerSettings.Load()
			' Password is always sent back as String.Empty, so the stored password never reaches
			' the client. SaveSettings depends on this by reading a blank password as "unchanged".
			Dim res = New MailServerSettingsDTO() With {
				.Server = settings.Server,
				.Port = settings.Port,
				.UseSSL = settings.UseSSL,
				.Username = settings.Username,
				.Password = String.Empty,
				.From = settings.From,
				.ReplyTo = settings.ReplyTo,
				.Timeout = settings.Timeout,
				.MaxRecipients = settings.MaxRecipients
			}
			Return New ServiceResponse(Of MailServerSettingsDTO)(res)
		End Function

		<SessionOperation()>
		Friend Function SaveSettings(src As MailServerSettingsDTO) As ServiceResponse Implements IMailService.SaveSettings
			' Every other field is taken from src as given, so a missing value in the DTO
			' overwrites the stored one.
			Dim settings = New MailServerSettings() With {
				.Server = src.Server,
				.Port = src.Port,
				.UseSSL = src.UseSSL,
				.Username = src.Username,
				.Password = src.Password,
				.From = src.From,
				.ReplyTo = src.ReplyTo,
				.Timeout = src.Timeout,
				.MaxRecipients = src.MaxRecipients
			}

			' A blank or whitespace password keeps the stored one, so saving the DTO that
			' LoadSettings returned does not wipe it. Because of this, the password can never be
			' set to empty through this method.
			If String.IsNullOrWhiteSpace(src.Password) Then
				Dim tmp = MailServerSettings.Load()
				settings.Password = tmp.Password
			End If

			settings.Save()
			Return ServiceResponse.OK
		End Function

		<ServiceOperation()>
		Friend Function TestSettings(sendTo As String) As ServiceResponse(Of TaskDTO) Implements IMailService.TestSettings
			' The test runs as a background task, and only its Id is returned, so the caller can
			' follow its progress and messages.
			Dim test = TestMailTask.Run(sendTo)
			Return New ServiceResponse(Of TaskDTO)(test)
		End Function

		<SessionOperation()>
		Friend Function DeleteMailRequest(requestID As Guid) As ServiceResponse Implements IMailService.DeleteMailRequest
			MailRequest.Delete(requestID)
			Return ServiceResponse.OK
		End Function

		<SessionOperation()>
		Friend Function DeleteAllMailRequests() As ServiceResponse Implements IMailService.DeleteAllMailRequests
			MailRequest.DeleteAll()
			Return ServiceResponse.OK
		End Function

		<SessionOperation()>
		Friend Function RetryMailRequest(requestId As Guid) As ServiceResponse Implements IMailService.RetryMailRequest
			Dim req = MailRequest.Load(requestId)
			' An unknown requestId is skipped silently, and the call still reports OK.
			If req IsNot Nothing Then MailQueue.Enqueue(req)
			Return ServiceResponse.OK
		End Function

		<SessionOperation()>
		Friend Function RetryAllMailRequests() As ServiceResponse Implements IMailService.RetryAllMailRequests
			' Every stored request is queued again without any filter.
			For Each m In MailRequest.List()
				MailQueue.Enqueue(m)
			Next
			Return ServiceResponse.OK
		End Function

		<SessionOperation()>
		Friend Function GetMailRequestCount() As ServiceResponse(Of Long) Implements IMailService.GetMailRequestCount
			Dim cnt = MailRequest.Count()
			Return New ServiceResponse(Of Long)(cnt)
		End Function

	End Class

	Friend NotInheritable Class TestMailTask
		Inherits ServiceTask

		Private ReadOnly SendTo As String
		''' <summary>
		''' Steps is the current step total. OnTaskStatus raises it whenever progress catches up
		''' with it.
		''' </summary>
		Private Steps As Integer

		Private Sub New(sendTo As String)
			Me.SendTo = sendTo
		End Sub

		Friend Shared Function Run(sendTo As String) As TaskDTO
			Dim task = New TestMailTask(sendTo)
			task.RunTask(AddressOf task.DoWork, Nothing)
			Return New TaskDTO(task.Id)
		End Function

		Protected Overrides Sub OnTaskStatus(status As TaskStatusDTO)
			' Each status report advances one step. When the position reaches Steps, 20 more steps
			' are added, so progress keeps moving during a slow send.
			If MyBase.NextStep(1) >= Steps Then Steps = MyBase.AddSteps(20)
		End Sub

		Private Sub DoWork(state As Object)

			If String.IsNullOrWhiteSpace(SendTo) Then MyBase.FailTask("Email address is required.")

			' The initial total is 50 steps.
			Steps = MyBase.AddSteps(50)
			Using ds = New DataSession()

				TestMail()

				' The jump is ten times the current total, for example 500 when Steps is 50, which
				' pushes progress well past the end once the send has finished.
				MyBase.NextStep(Steps * 10)
			End Using
		End Sub

		Private Sub TestMail()

			MyBase.SetInfo("Sending test mail ...")

			Try
				Dim msg = New GenericMailMessage() With {
							.SendTo = SendTo,
							.Subject = "Mail Server Settings - Test Message",
							.Body = String.Format("This test email was generated on {0:D} at {0:T} on behalf of {1}.", DateTime.Now, Core.Security.User.GetCurrentUser().DisplayName)
				}
				msg.SendTest()
				MyBase.AddInfo("Successfully sent test mail.")
			Catch ex As Exception
				Log.Warn("Failed to send mail!", ex)
				Me.AddException(ex)
				Me.Failed = True
			End Try

		End Sub

		''' <summary>
		''' Builds one error message from the outer exception, then adds each nested inner
		''' exception's text to that same message, from the outermost to the innermost.
		''' </summary>
		Private Sub AddException(ex As Exception)
			Dim msg = MyBase.CreateError(ex.Message)
			If ex.InnerException IsNot Nothing Then Me.AddInnerException(msg, ex.InnerException)
			MyBase.AddMessage(msg)
		End Sub

		Private Sub AddInnerException(msg As TaskMessageDTO, ex As Exception)
			msg.AddError(ex.Message)
			If ex.InnerException IsNot Nothing Then Me.AddInnerException(msg, ex.InnerException)
		End Sub

	End Class

End Namespace
