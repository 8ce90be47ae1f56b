' Exposes the licensing operations. It builds Elixir URLs for generating, releasing or reserving
' licenses, and flips the Released flag in the stored licensing settings. It also applies the
' license key and refreshes each registered product's license status, loads and saves validated
' settings, reports the latest licensing event and starts the license update task. The settings
' operations load LicensingSettings fresh and save it back, so the persisted settings are the
' state they share. Generate URLs are refused while Released is True, so after Release the caller
' must call Reserve before licenses can be downloaded again.
Imports Sydatra.Core.Licensing
Imports Sydatra.Data
Imports Sydatra.Logging
Imports Sydatra.Server.Services
Imports Sydatra.Services
Imports Sydatra.Services.Tasks
Imports LorroZa.Core
Imports LorroZa.Core.Elixir
Imports LorroZa.Core.Licensing
Imports LorroZa.Core.Security
Imports LorroZa.Services.Licensing

Namespace Services.Licensing

    Friend NotInheritable Class LicensingService
        Inherits ServiceHost(Of ILicensingService, LicensingService)
        Implements ILicensingService

        Protected Overrides Sub InitService()
            ' The timer task starts once when the service initializes; SaveSettings later calls
            ' Update on it instead of starting it again.
            Call LicensingTimerTask.Start()
        End Sub

#Region "ILicensingService"

        <SessionOperation>
        Friend Function GetGenerateURL() As ServiceResponse(Of String) Implements ILicensingService.GetGenerateURL
            Return GenerateURL(ElixirAction.Generate)
        End Function
        <SessionOperation>
        Friend Function GetReleaseURL() As ServiceResponse(Of String) Implements ILicensingService.GetReleaseURL
            Return GenerateURL(ElixirAction.Release)
        End Function
        <SessionOperation>
        Friend Function GetReserveURL() As ServiceResponse(Of String) Implements ILicensingService.GetReserveURL
            Return GenerateURL(ElixirAction.Reserve)
        End Function
        <SessionOperation>
        Friend Function CanReserve() As ServiceResponse(Of Boolean) Implements ILicensingService.CanReserve
            ' Reserving is offered only while licenses stand released, so this simply reports the
            ' Released flag.
            Dim settings As LicensingSettings = LicensingSettings.Load
            Return New ServiceResponse(Of Boolean)(settings.Released)
        End Function

        <SessionOperation>
        Friend Function Release() As ServiceResponse Implements ILicensingService.Release
            Dim settings As LicensingSettings = LicensingSettings.Load
            ' Enabled and Released are both saved before any product data is cleared, so the
            ' Released flag is already in place to block Generate URLs.
            settings.Enabled = False
            settings.Released = True
            settings.Save()
            'Clear
            For Each prod As Product In ProductRegistry.GetProducts
                Dim data As LicenseData = LicenseData.Load(prod.ID)
                If (data IsNot Nothing) Then
                    Call data.Clear()
                End If
                If prod.ClearLicense() Then
                    Log.WarnFormat("Removed {0} license.", prod.Name)
                End If
            Next
            Return ServiceResponse.OK
        End Function
        <SessionOperation>
        Friend Function Reserve() As ServiceResponse Implements ILicensingService.Reserve
            Dim settings As LicensingSettings = LicensingSettings.Load
            ' Only the Released flag is reset here; Enabled stays False as Release left it until
            ' the settings are saved with it turned on.
            settings.Released = False
            settings.Save()
            Return ServiceResponse.OK
        End Function

        <SessionOperation>
        Public Function GetLicenseKey() As ServiceResponse(Of String) Implements ILicensingService.GetLicenseKey
            Dim key As String = ElixirData.GetLicenseKey
            Return New ServiceResponse(Of String)(key)
        End Function
        <SessionOperation>
        Friend Function SetLicenseKey(licenseKey As String) As ServiceResponse Implements ILicensingService.SetLicenseKey
            Try
                ' Product statuses are refreshed only when the key was accepted. LoadLicenseData
                ' throws for a product with no stored data, which ends the loop at that product.
                If ElixirData.SetLicenseKey(licenseKey) Then
                    For Each prod As Product In ProductRegistry.GetProducts
                        Dim status As Product.Status = prod.GetStatus
                        LoadLicenseData(prod.ID).SetStatus(status.Code, status.Message)
                    Next
                End If
            Catch ex As Exception
                ' Every failure, including a missing-data error from LoadLicenseData, is logged
                ' and then reported to the caller as an invalid license key.
                Log.Warn("Failed to set license key.", ex)
                Throw New ServiceException(ServiceErrorCode.InvalidLicensingKey, "Invalid license key.")
            End Try
            Return ServiceResponse.OK
        End Function

        <SessionOperation>
        Friend Function LoadSettings() As ServiceResponse(Of LicensingSettingsDTO) Implements ILicensingService.LoadSettings
            Dim settings As LicensingSettings = LicensingSettings.Load
            'Map to DTO
            Dim dto As New LicensingSettingsDTO With {
                .Enabled = settings.Enabled,
                .ServerURL = settings.ServerURL,
                .Interval = settings.Interval,
                .NotifyInterval = settings.NotifyInterval,
                .NotifyMessage = settings.NotifyMessage,
                .NotifyOnError = settings.NotifyOnError
            }
            Return New ServiceResponse(Of LicensingSettingsDTO)(dto)
        End Function

        <SessionOperation>
        Friend Function SaveSettings(src As LicensingSettingsDTO) As ServiceResponse Implements ILicensingService.SaveSettings
            'Validate
            Call Validate(src)
            ' Validate has already run, and it may have replaced src.NotifyOnError with the
            ' identity's name, so that name is what gets stored.
            Dim settings As LicensingSettings = LicensingSettings.Load
            ' The old interval is compared before it is overwritten, so the timer is only
            ' rescheduled on a real change: stored 60 and incoming 60 skip Update, while 60 to 30
            ' calls it.
            Dim changed As Boolean = settings.Interval <> src.Interval
            settings.Enabled = src.Enabled
            settings.ServerURL = src.ServerURL
            settings.Interval = src.Interval
            settings.NotifyInterval = src.NotifyInterval
            settings.NotifyMessage = src.NotifyMessage
            settings.NotifyOnError = src.NotifyOnError
            Call settings.Save()
            If changed Then
                Call LicensingTimerTask.Update()
            End If
            Return ServiceResponse.OK
        End Function

        <SessionOperation>
        Friend Function GetRecentEvent() As ServiceResponse(Of LicensingEventDTO) Implements ILicensingService.GetRecentEvent
            Dim evt = LicensingEvent.GetRecentEvent
            ' With no events at all, a LicensingEventNotFound error is raised rather than an empty
            ' DTO being returned.
            If (evt Is Nothing) Then
                Throw New ServiceException(ServiceErrorCode.LicensingEventNotFound, "No licensing events found.")
            End If
            Dim dto As New LicensingEventDTO With {
                .EventID = evt.Id,
                .EventDate = evt.EventDate,
                .Success = (evt.Level <> LorroZa.Services.Events.EventLevel.Error),
                .Message = evt.Message,
                .Details = evt.Details,
                .URL = evt.URL
            }
            Return New ServiceResponse(Of LicensingEventDTO)(dto)
        End Function

        <ServiceOperation>
        Friend Function UpdateLicenses() As ServiceResponse(Of TaskDTO) Implements ILicensingService.UpdateLicenses
            Dim t As TaskDTO = UpdateLicensesTask.Run
            Return New ServiceResponse(Of TaskDTO)(t)
        End Function

#End Region

        ''' <summary>
        ''' The checks run in order: ClientID first, then InstanceID (same message, different error
        ''' codes), then the Released check. The Released check applies only to Generate, so Release
        ''' and Reserve URLs can still be built while released.
        ''' </summary>
        Private Shared Function GenerateURL(action As ElixirAction) As ServiceResponse(Of String)
            Dim data As ElixirData = ElixirData.Create
            If String.IsNullOrWhiteSpace(data.ClientID) Then
                Throw New ServiceException(ServiceErrorCode.LicenseKeyNotApplied, My.Resources.LICENSE_KEY_NOT_APPLIED)
            End If
            If String.IsNullOrWhiteSpace(data.InstanceID) Then
                Throw New ServiceException(ServiceErrorCode.LicensingEventNoInstanceID, My.Resources.LICENSE_KEY_NOT_APPLIED)
            End If
            Dim settings As LicensingSettings = LicensingSettings.Load
            If (action = ElixirAction.Generate) AndAlso settings.Released Then
                Throw New ServiceException(ServiceErrorCode.ReserveLicenses, "Licenses cannot be downloaded: Licenses have not been reserved.")
            End If
            ' The client uses the configured server URL and the current Elixir data, so a changed
            ' ServerURL takes effect on the next URL request.
            Dim client As New ElixirClient(settings.ServerURL, data, Nothing)
            Dim url As String = client.CreateURL(action, True)
            Return New ServiceResponse(Of String)(url)
        End Function

        ''' <summary>
        ''' Wraps LicenseData.Load so that a missing record becomes a LicenseDataNotFound service
        ''' error instead of a Nothing the caller must check.
        ''' </summary>
        Private Shared Function LoadLicenseData(id As Guid) As LicenseData
            Dim data As LicenseData = LicenseData.Load(id)
            If (data Is Nothing) Then
                Throw New ServiceException(ServiceErrorCode.LicenseDataNotFound, My.Resources.LICENSE_DATA_NOT_FOUND)
            End If
            Return data
        End Function

        ''' <summary>
        ''' Validate stops at the first failing rule. Both intervals must be strictly positive: 0 or
        ''' -5 is rejected and 1 is accepted, and the two interval errors share a message but differ
        ''' in code.
        ''' </summary>
        Private Shared Sub Validate(src As LicensingSettingsDTO)
            If String.IsNullOrWhiteSpace(src.ServerURL) Then
                Throw New ServiceException(ServiceErrorCode.InvalidLicensingServer, "Server URL is required.")
            End If

            If (src.Interval <= 0) Then
                Throw New ServiceException(ServiceErrorCode.InvalidLicensingInterval, "Interval must be greater than zero.")
            End If

            If (src.NotifyInterval <= 0) Then
                Throw New ServiceException(ServiceErrorCode.InvalidLicensingNotifyInterval, "Interval must be greater than zero.")
            End If

            ' An empty NotifyOnError is allowed and left as is. Otherwise it must resolve to an
            ' identity, and if that identity is a User it must be active; identities that are not
            ' User objects pass.
            If Not String.IsNullOrWhiteSpace(src.NotifyOnError) Then
                Dim identity As Identity = Identity.Load(src.NotifyOnError)
                If (identity Is Nothing) Then
                    Throw New ServiceException(ServiceErrorCode.UserNotFound, "Identity not found.")
                End If
                Dim user As User = TryCast(identity, User)
                If (user IsNot Nothing) AndAlso Not user.IsActive Then
                    Throw New ServiceException(ServiceErrorCode.UserNotFound, "User is not active.")
                End If
                ' The identity's own name is written back into the DTO, so the stored value is
                ' that name rather than whatever string the caller used to look it up.
                src.NotifyOnError = identity.Name
            End If
        End Sub

    End Class

End Namespace
