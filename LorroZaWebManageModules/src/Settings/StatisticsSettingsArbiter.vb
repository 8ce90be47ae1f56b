' Loads and saves the statistics-sharing settings through the statistics service. Load reads the
' settings DTO and copies its four fields by hand into a new StatisticsSettingsUIO, which it holds
' as InnerTarget. Commit copies the same four fields from InnerTarget into a new DTO and saves it.
' A service error in either direction is passed to RuleViolationManager.Throw.
Imports Sydatra.Services
Imports LorroZa.Services.Statistics
Imports LorroZa.Web.UI.FeatureSets

Namespace Settings

    ''' <summary>
    ''' Processor Logic to save and Load the StatisticsSettingsUIO.
    ''' </summary>
    Public Class StatisticsSettingsArbiter
        Inherits Arbiter

        Sub New()
            TargetType = GetType(StatisticsSettingsDTO).Name
        End Sub

        ''' <summary>
        ''' Load the StatisticsSettings from the Server
        ''' </summary>
        Public Overrides Sub Load()
            MyBase.Load()

            Dim service As IStatisticsService = New StatisticsServiceClient()
            Dim response As ServiceResponse(Of StatisticsSettingsDTO) = service.LoadSettings()

            If response.HasError Then
                RuleViolationManager.Throw(response.Error)
            End If

            ' The fields are copied by hand rather than mapped, so a field added to both the DTO
            ' and the UIO must also be added here and in Commit.
            InnerTarget = New StatisticsSettingsUIO() With
            {
                .Enabled = response.Data.Enabled,
                .ServerURL = response.Data.ServerURL,
                .Interval = response.Data.Interval,
                .Anonymize = response.Data.Anonymize
            }
        End Sub

        ''' <summary>
        ''' Save the StatisticsSettings to the Server
        ''' </summary>
        Public Overrides Sub Commit()
            MyBase.Commit()

            Dim data As StatisticsSettingsUIO = InnerTarget

            Dim dto As New StatisticsSettingsDTO() With
            {
                         .Enabled = data.Enabled,
                         .ServerURL = data.ServerURL,
                         .Interval = data.Interval,
                         .Anonymize = data.Anonymize
            }

            ' A new service client is created for each call, as Load also does.
            Dim service As New StatisticsServiceClient()
            Dim response As ServiceResponse = service.SaveSettings(dto)

            If response.HasError Then
                RuleViolationManager.Throw(response.Error)
            End If
        End Sub

    End Class
End Namespace
