Imports AutoMapper
Imports Sydatra.Services
Imports LorroZa.Services.Settings
Imports LorroZa.Web.UI.FeatureSets

Namespace Settings

    ''' <summary>
    ''' Processor logic to save and load the SystemFlagsUIO.
    ''' </summary>
    Public Class SystemFlagsArbiter
        Inherits Arbiter

        Sub New()
            ' TargetType is the DTO type name, not the UIO type name.
            TargetType = GetType(SystemFlagsDTO).Name
        End Sub

        ''' <summary>
        ''' Load the SystemFlags from the Server
        ''' </summary>
        Public Overrides Sub Load()
            ' The base Load runs first, then InnerTarget is replaced with the loaded flags.
            MyBase.Load()

            InnerTarget = LoadSystemFlags()
        End Sub

        ''' <summary>
        ''' Performs the logic to save the SystemFlags.
        ''' </summary>
        Public Overrides Sub Commit()
            MyBase.Commit()

            SaveSystemFlags(InnerTarget)
        End Sub

        ''' <summary>
        ''' Load the SystemFlags from the Server
        ''' </summary>
        Private Function LoadSystemFlags() As SystemFlagsUIO
            Dim result As SystemFlagsUIO = Nothing

            Dim client As ISystemFlagsService = New SystemFlagsServiceClient()

            Dim response As ServiceResponse(Of SystemFlagsDTO) = client.LoadSystemFlags()

            ' On a load error the service error is passed to RuleViolationManager, as when
            ' saving.
            If response.HasError Then
                RuleViolationManager.Throw(response.Error)
                result = Nothing
            Else
                ' This needs a SystemFlagsDTO-to-SystemFlagsUIO map in the static AutoMapper
                ' configuration. Without it, Map throws at runtime.
                result = Mapper.Map(Of SystemFlagsUIO)(response.Data)
            End If

            Return result
        End Function

        ''' <summary>
        ''' Save the SystemFlags to the Server
        ''' </summary>
        Private Sub SaveSystemFlags(uio As SystemFlagsUIO)
            ' Saving needs the reverse map, UIO to DTO, to be configured as well.
            Dim dto As SystemFlagsDTO = Mapper.Map(Of SystemFlagsDTO)(uio)

            Dim client As ISystemFlagsService = New SystemFlagsServiceClient()

            Dim response As ServiceResponse = client.SaveSystemFlags(dto)

            If response.HasError Then
                RuleViolationManager.Throw(response.Error)
            End If
        End Sub
    End Class
End Namespace
