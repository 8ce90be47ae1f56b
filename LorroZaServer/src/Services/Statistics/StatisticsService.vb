Imports Sydatra.Server.Services
Imports Sydatra.Services
Imports LorroZa.Core

Namespace Services.Statistics
   ''' <summary>
   ''' Serves the statistics reporting settings and owns the StatisticsTimerTask. The task is
   ''' started when the host initializes and updated whenever a save changes the interval.
   ''' </summary>
   Friend NotInheritable Class StatisticsService
      Inherits ServiceHost(Of LorroZa.Services.Statistics.IStatisticsService, StatisticsService)
      Implements LorroZa.Services.Statistics.IStatisticsService


      Protected Overrides Sub InitService()
         ' Starts the timer task when the service host initializes, before any operation here can
         ' change the interval.
         StatisticsTimerTask.Start()
      End Sub


      <SessionOperation()> _
      Friend Function LoadSettings() As ServiceResponse(Of LorroZa.Services.Statistics.StatisticsSettingsDTO) Implements LorroZa.Services.Statistics.IStatisticsService.LoadSettings
         ' Load takes no id and its result is used without a Nothing check.
         Dim src = Core.Statistics.StatisticsSettings.Load()
         Dim result As New LorroZa.Services.Statistics.StatisticsSettingsDTO With {
            .Enabled = src.Enabled,
            .ServerURL = src.ServerURL,
            .Interval = src.Interval,
            .Anonymize = src.Anonymize
            }
         Return New ServiceResponse(Of LorroZa.Services.Statistics.StatisticsSettingsDTO)(result)
      End Function

      <SessionOperation()> _
      Friend Function SaveSettings(src As LorroZa.Services.Statistics.StatisticsSettingsDTO) As ServiceResponse Implements LorroZa.Services.Statistics.IStatisticsService.SaveSettings
         ' Validation runs before anything is loaded or assigned, so rejected input leaves the
         ' stored settings unchanged.
         Validate(src)
         Dim stats = Core.Statistics.StatisticsSettings.Load()
         ' The comparison must happen before the assignments, since afterwards both sides would
         ' match. Changing 60 to 120 triggers Update, while toggling only Enabled or Anonymize
         ' does not.
         Dim intervalChanged = stats.Interval <> src.Interval

         stats.Enabled = src.Enabled
         stats.ServerURL = src.ServerURL
         stats.Interval = src.Interval
         stats.Anonymize = src.Anonymize
         stats.Save()
         If intervalChanged Then
            StatisticsTimerTask.Update()
         End If
         Return ServiceResponse.OK
      End Function

      ''' <summary>
      ''' Rejects a ServerURL that is Nothing, empty or only whitespace, and any Interval of zero or
      ''' below, such as 0 or -5.
      ''' </summary>
      Private Shared Sub Validate(src As LorroZa.Services.Statistics.StatisticsSettingsDTO)
         If String.IsNullOrWhiteSpace(src.ServerURL) Then
            Throw New ServiceException(LorroZa.Services.Statistics.IStatisticsService.Error.InvalidServerURL, "Server URL is required.")
         End If
         If src.Interval <= 0 Then
            Throw New ServiceException(LorroZa.Services.Statistics.IStatisticsService.Error.InvalidInterval, "Interval must be greater than zero.")
         End If
      End Sub
   End Class
End Namespace
