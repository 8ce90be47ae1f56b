Imports Sydatra.Data
Imports Sydatra.Data.Criterion
Imports Sydatra.Services
Imports Sydatra.Server.Services
Imports LorroZa.Core.Jobs
Imports LorroZa.Core.Rules.Jobs
Imports LorroZa.Core.Security
Imports LorroZa.Core.Settings
Imports LorroZa.Services
Imports LorroZa.Services.Jobs

Namespace Services.Jobs

    ''' <summary>
    ''' This service allows a client to interact with job settings.
    ''' </summary>
    Friend NotInheritable Class JobSettingsService
        Inherits ServiceHost(Of IJobSettingsService, JobSettingsService)
        Implements IJobSettingsService

        ''' <summary>
        ''' This operation is used to load job settings.
        ''' </summary>
        ''' <returns>The settings.</returns>
        <SessionOperation()> _
        Friend Function LoadSettings() As ServiceResponse(Of JobSettingsDTO) Implements IJobSettingsService.LoadSettings
            Dim settings As JobSettingsDTO

            settings = New JobSettingsDTO()
            settings.RunAs = SystemSetting.GetStringValue("jobs.default.run.as")
            settings.ErrorMessage = GetMailMessage("jobs.notification.error.message")
            settings.SuccessMessage = GetMailMessage("jobs.notification.success.message")

            Return New ServiceResponse(Of JobSettingsDTO)(settings)
        End Function

        ''' <summary>
        ''' This operation is used to save job settings.
        ''' </summary>
        <SessionOperation()> _
        Friend Function SaveSettings(ByVal settings As JobSettingsDTO) As ServiceResponse Implements IJobSettingsService.SaveSettings
            ' A blank or whitespace-only name is stored as Nothing, so the default run-as user is
            ' cleared rather than saved as an empty string.
            If String.IsNullOrWhiteSpace(settings.RunAs) Then
                settings.RunAs = Nothing
            Else
                Dim runAsUser As User

                ' The name is trimmed before the lookup and stored trimmed, so " admin " is
                ' checked and saved as "admin".
                settings.RunAs = settings.RunAs.Trim()
                runAsUser = User.LoadByName(settings.RunAs)
                ' The user must exist, be active and hold a full license, checked in that order.
                ' The first failed check throws InvalidRunAs before any setting is written.
                If runAsUser Is Nothing Then Throw New ServiceException(IJobSettingsService.Error.InvalidRunAs, "User not found.")
                If runAsUser.IsActive = False Then Throw New ServiceException(IJobSettingsService.Error.InvalidRunAs, "User must be active.")
                If runAsUser.LicenseType <> LorroZa.Services.Security.UserLicenseType.Full Then Throw New ServiceException(IJobSettingsService.Error.InvalidRunAs, "User requires a full license.")
            End If

            ' These writes run only once the run-as checks have passed.
            SystemSetting.SetStringValue("jobs.default.run.as", settings.RunAs)
            ' Only the Value of each message DTO is persisted. Its ID, Name and Tags come back
            ' from the client but are ignored here.
            SystemSetting.SetStringValue("jobs.notification.error.message", settings.ErrorMessage.Value)
            SystemSetting.SetStringValue("jobs.notification.success.message", settings.SuccessMessage.Value)

            Return ServiceResponse.OK
        End Function

        ''' <summary>
        ''' Builds the DTO for one mail-message setting by copying its Id, Name and StringValue from
        ''' the stored SystemSetting. LoadSettings calls it for both notification messages.
        ''' </summary>
        Private Shared Function GetMailMessage(ByVal id As String) As LorroZa.Services.Notifications.MailMessageDTO
            Dim setting As LorroZa.Core.Settings.SystemSetting
            Dim dto As LorroZa.Services.Notifications.MailMessageDTO

            setting = LorroZa.Core.Settings.SystemSetting.Load(id, False)
            dto = New LorroZa.Services.Notifications.MailMessageDTO()
            dto.ID = setting.Id
            dto.Name = setting.Name
            dto.Value = setting.StringValue
            ' Every message DTO gets the same fixed list of four tag names, whichever setting it
            ' was built from.
            dto.Tags = New Sydatra.Services.Collections.StringCollection() From {"application-name", "application-url", "job-name", "jobs-url"}

            Return dto
        End Function

        ''' <summary>
        ''' This operation is used to load expressions.
        ''' </summary>
        <SessionOperation()> _
        Friend Function LoadExpressions() As ServiceResponse(Of JobExpressionCollection) Implements IJobSettingsService.LoadExpressions
            Dim result As JobExpressionCollection

            result = GetExpressions()
            Return New ServiceResponse(Of JobExpressionCollection)(result)
        End Function

        ''' <summary>
        ''' This operation is used to save expressions.
        ''' </summary>
        <SessionOperation()> _
        Friend Function SaveExpressions(ByVal expressions As JobExpressionCollection) As ServiceResponse Implements IJobSettingsService.SaveExpressions
            SetExpressions(expressions)
            Return ServiceResponse.OK
        End Function

        ''' <summary>
        ''' This operation is used to validate an expression.
        ''' </summary>
        <ServiceOperation()> _
        Friend Function ValidateExpression(ByVal expression As String) As ServiceResponse(Of String) Implements IJobSettingsService.ValidateExpression
            Try
                ' The string returned by the validator replaces the input, and that returned
                ' string is what the caller receives.
                expression = ExpressionValidator.Validate(expression)

            Catch exception As Exception
                ' Any exception from validation becomes an InvalidExpression ServiceException. Its
                ' message is kept but its original type is not.
                Throw New ServiceException(IJobSettingsService.Error.InvalidExpression, exception.Message)

            End Try

            Return New ServiceResponse(Of String)(expression)
        End Function

        ''' <summary>
        ''' This operation is used to retrieve the next set of fire times.
        ''' </summary>
        <ServiceOperation()> _
        Friend Function GetFireTimes(ByVal expression As String, ByVal count As Integer) As ServiceResponse(Of Sydatra.Services.Collections.DateCollection) Implements IJobSettingsService.GetFireTimes
            Dim times As Sydatra.Services.Collections.DateCollection

            ' The expression and count are passed straight to JobManager and are not checked here.
            times = New Sydatra.Services.Collections.DateCollection(JobManager.GetFireTimes(expression, count))
            Return New ServiceResponse(Of Sydatra.Services.Collections.DateCollection)(times)
        End Function

        ''' <summary>
        ''' JobExpressions maps expression text (key) to display name (value). This method turns
        ''' each pair into a DTO, sorted by name.
        ''' </summary>
        Private Shared Function GetExpressions() As JobExpressionCollection
            Dim result As JobExpressionCollection

            result = New JobExpressionCollection()

            Dim expressions As JobExpressions
            expressions = JobExpressions.Load()
            For Each expression As KeyValuePair(Of String, String) In expressions.OrderBy(Function(p) p.Value)
                ' Key and value swap roles in the DTO. A pair with key "E1" and value "Nightly"
                ' yields Name "Nightly" and Expression "E1".
                result.Add(New JobExpressionDTO() With {.Name = expression.Value, .Expression = expression.Key})
            Next

            Return result
        End Function

        ''' <summary>
        ''' Validates every submitted expression and saves the set only if all are valid. It then
        ''' passes the saved collection to each job's schedule.
        ''' </summary>
        Private Shared Sub SetExpressions(ByVal items As JobExpressionCollection)
            ' The collection is built from the submitted items alone, not loaded from storage.
            Dim expressions As JobExpressions = New JobExpressions()
            Dim errors As Sydatra.Services.Collections.StringDictionary = New Sydatra.Services.Collections.StringDictionary()

            For Each item In items
                Try
                    ExpressionValidator.Validate(item.Expression)
                Catch ex As Exception
                    ' Errors are keyed by expression text. If the same invalid expression appears
                    ' twice, only the last message is kept.
                    errors(item.Expression) = ex.Message
                End Try
                ' Invalid items are still added here, but nothing is saved while any error exists.
                ' For duplicate expressions, the later item's name overwrites the earlier one.
                expressions(item.Expression) = item.Name
            Next

            ' Every item is validated before this check, so the client receives all bad
            ' expressions at once under the "errors" tag rather than only the first.
            If errors.Count > 0 Then
                Throw New ServiceException(IJobSettingsService.Error.InvalidExpression, "Invalid expressions!").AddTag("errors", errors)
            End If

            ' The collection is saved before any job is touched.
            expressions.Save()

            'Update existing jobs.
            For Each existingJob In LorroZa.Core.Jobs.Job.List()
                ' Each existing job's schedule summary is updated against the new collection
                ' through UpdateSummary.
                existingJob.Schedule.UpdateSummary(expressions)
            Next
        End Sub


    End Class
End Namespace
