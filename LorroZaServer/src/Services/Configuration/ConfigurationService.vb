Imports Sydatra.Server.Services
Imports Sydatra.Services
Imports Sydatra.Services.Tasks
Imports LorroZa.Services.Configuration

Namespace Services.Configuration

  ''' <summary>
  ''' Exposes configuration export and import as service operations, each starting a server task
  ''' with False as its second argument and returning the resulting TaskDTO wrapped in a
  ''' ServiceResponse.
  ''' </summary>
  Friend NotInheritable Class ConfigurationService
    Inherits ServiceHost(Of IConfigurationService, ConfigurationService)
    Implements IConfigurationService

    ''' <summary>
    ''' Export supplies Nothing as the task's first argument, unlike Import, which supplies a file
    ''' path.
    ''' </summary>
    <ServiceOperation()>
    Friend Function Export() As ServiceResponse(Of TaskDTO) Implements IConfigurationService.Export

      'Run the task
      Dim task As TaskDTO = LorroZa.Server.Configuration.ExportTask.Run(Nothing, False)

      'Return
      Return New ServiceResponse(Of TaskDTO)(task)

    End Function

    ''' <summary>
    ''' filePath is passed through as given, so any check on it rests with ImportTask.Run.
    ''' </summary>
    <ServiceOperation()>
    Friend Function Import(ByVal filePath As String) As ServiceResponse(Of TaskDTO) Implements IConfigurationService.Import

      'Run the task
      Dim task As TaskDTO = LorroZa.Server.Configuration.ImportTask.Run(filePath, False)

      'Return
      Return New ServiceResponse(Of TaskDTO)(task)

    End Function

  End Class

End Namespace
