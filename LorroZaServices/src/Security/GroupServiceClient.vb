' Exposes the group operations of IGroupService to callers by deriving from ServiceClient(Of
' IGroupService) and implementing that same interface. Each method hands the inherited Invoke a
' lambda that calls the same-named method on the service instance Invoke supplies, and returns
' whatever Invoke yields.
Option Strict On
Option Explicit On
Option Infer Off

Imports Sydatra.Services
Imports Sydatra.Services.Tasks

Namespace Security

  Public NotInheritable Class GroupServiceClient
    Inherits ServiceClient(Of IGroupService)
    Implements IGroupService

#Region " IGroupService "

    Public Function AddGroup(ByVal group As GroupDTO) As ServiceResponse(Of Integer?) Implements IGroupService.AddGroup

      Return Invoke(Of ServiceResponse(Of Integer?))(
          Function(service)

            Return service.AddGroup(group)

          End Function)

    End Function

    ''' <summary>
    ''' Responds with a TaskDTO rather than a plain response; the request carries the group IDs and
    ''' the RemoveReferences flag.
    ''' </summary>
    Public Function DeleteGroups(ByVal req As DeleteGroupsRequest) As ServiceResponse(Of Sydatra.Services.Tasks.TaskDTO) Implements IGroupService.DeleteGroups

      Return Invoke(Of ServiceResponse(Of TaskDTO))(
          Function(service)

            Return service.DeleteGroups(req)

          End Function)

    End Function

    Public Function LoadGroup(ByVal id As Integer) As ServiceResponse(Of GroupDTO) Implements IGroupService.LoadGroup

      Return Invoke(Of ServiceResponse(Of GroupDTO))(
    Function(service)

        Return service.LoadGroup(id)

    End Function)

    End Function

    ''' <summary>
    ''' Unlike AddGroup, yields a ServiceResponse that holds no value.
    ''' </summary>
    Public Function SaveGroup(ByVal group As GroupDTO) As ServiceResponse Implements IGroupService.SaveGroup
      Return Invoke(Of ServiceResponse)(
          Function(service)
            Return service.SaveGroup(group)
          End Function)
    End Function

#End Region

  End Class

End Namespace
