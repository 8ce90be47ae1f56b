' Exposes the synchronization operations of ISyncService to callers by deriving from
' ServiceClient(Of ISyncService) and implementing that same interface. Each method hands Invoke a
' lambda that calls the same-named method on the service instance Invoke supplies, and returns
' whatever Invoke yields. Settings are keyed by Guid, while groups and users are addressed by
' Integer IDs, and the four sync calls all respond with a TaskDTO.
Option Strict On
Option Explicit On
Option Infer Off

Imports Sydatra.Services
Imports Sydatra.Services.Tasks

Namespace Security

  Public NotInheritable Class SyncServiceClient
    Inherits ServiceClient(Of ISyncService)
    Implements ISyncService

#Region " ISyncService "

    ''' <summary>
    ''' Takes no arguments and returns a SyncSettingsDTO in the response, which is the same type
    ''' that AddSettings and SaveSettings accept.
    ''' </summary>
    Public Function NewSettings() As ServiceResponse(Of SyncSettingsDTO) Implements ISyncService.NewSettings

      Return Invoke(Of ServiceResponse(Of SyncSettingsDTO))(
        Function(service)

          Return service.NewSettings()

        End Function)

    End Function

    ''' <summary>
    ''' The response's Guid? matches the Guid keys that LoadSettings and
    ''' DeleteSettingsRequest.TargetIDs use for settings.
    ''' </summary>
    Public Function AddSettings(settings As SyncSettingsDTO) As ServiceResponse(Of Guid?) Implements ISyncService.AddSettings
      Return Invoke(Of ServiceResponse(Of Guid?))(
        Function(service)
          Return service.AddSettings(settings)
        End Function)
    End Function

    ''' <summary>
    ''' The request holds the target Guids and a Confirmed flag, and its response carries no value.
    ''' </summary>
    Public Function DeleteSettings(req As DeleteSettingsRequest) As ServiceResponse Implements ISyncService.DeleteSettings
      Return Invoke(Of ServiceResponse)(
        Function(service)
          Return service.DeleteSettings(req)
        End Function)
    End Function

    Public Function LoadSettings(id As Guid) As ServiceResponse(Of SyncSettingsDTO) Implements ISyncService.LoadSettings
      Return Invoke(Of ServiceResponse(Of SyncSettingsDTO))(
        Function(service)
          Return service.LoadSettings(id)
        End Function)
    End Function

    Public Function SaveSettings(settings As SyncSettingsDTO) As ServiceResponse Implements ISyncService.SaveSettings
      Return Invoke(Of ServiceResponse)(
        Function(service)
          Return service.SaveSettings(settings)
        End Function)
    End Function


    ''' <summary>
    ''' Single-group counterpart of SyncGroups; both respond with a TaskDTO, as SyncUser and
    ''' SyncUsers do.
    ''' </summary>
    Public Function SyncGroup(id As Integer) As ServiceResponse(Of TaskDTO) Implements ISyncService.SyncGroup
      Return Invoke(Of ServiceResponse(Of TaskDTO))(
        Function(service)
          Return service.SyncGroup(id)
        End Function)
    End Function

    Public Function SyncGroups() As ServiceResponse(Of TaskDTO) Implements ISyncService.SyncGroups
      Return Invoke(Of ServiceResponse(Of TaskDTO))(
        Function(service)
          Return service.SyncGroups()
        End Function)
    End Function

    Public Function SyncUser(id As Integer) As ServiceResponse(Of TaskDTO) Implements ISyncService.SyncUser
      Return Invoke(Of ServiceResponse(Of TaskDTO))(
        Function(service)
          Return service.SyncUser(id)
        End Function)
    End Function

    Public Function SyncUsers() As ServiceResponse(Of TaskDTO) Implements ISyncService.SyncUsers
      Return Invoke(Of ServiceResponse(Of TaskDTO))(
        Function(service)
          Return service.SyncUsers()
        End Function)
    End Function

#End Region

  End Class

End Namespace
