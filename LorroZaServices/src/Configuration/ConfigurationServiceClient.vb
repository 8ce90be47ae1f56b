' Proxy for the configuration service. Export and Import each hand Invoke a lambda that calls the
' same operation, and both answer with a TaskDTO response. Import passes filePath on unchanged.
Imports Sydatra.Services
Imports Sydatra.Services.Tasks

Namespace Configuration

    Public NotInheritable Class ConfigurationServiceClient
        Inherits ServiceClient(Of IConfigurationService)
        Implements IConfigurationService

#Region " Public Methods "

        Public Function [Export]() As ServiceResponse(Of TaskDTO) Implements IConfigurationService.Export
            Return Me.Invoke(Function(service) service.Export)
        End Function

        Public Function [Import](filePath As String) As ServiceResponse(Of TaskDTO) Implements IConfigurationService.Import
            Return Me.Invoke(Function(service) service.Import(filePath))
        End Function

#End Region

    End Class

End Namespace
