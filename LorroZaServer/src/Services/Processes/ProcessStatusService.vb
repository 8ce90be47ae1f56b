' Adds, edits, deletes, fetches and lists the statuses that belong to a process, converting
' between ProcessStatus entities and ProcessStatusDTO objects. Add and save first run the shared
' Validate checks on the incoming DTO. They then load the owning process or the status through
' helpers that turn a missing record into a ServiceException with a not-found code. Every failure
' surfaces as a ServiceException carrying a ServiceError code and a resource message. Every result
' goes back wrapped in a ServiceResponse, and Convert is the one place that builds the outgoing
' DTO.
Imports Sydatra.Data.Entities
Imports Sydatra.Server.Services
Imports Sydatra.Services
Imports Sydatra.Core.Internals
Imports LorroZa.Core.Processes
Imports LorroZa.Services.Processes

Namespace Services.Processes
Friend NotInheritable Class ProcessStatusService
  Inherits ServiceHost(Of IProcessStatusService, ProcessStatusService)
  Implements IProcessStatusService

    '********************************************************************************************
    'AddStatus
    '********************************************************************************************
    <SessionOperation()>
    Friend Function AddStatus(src As ProcessStatusDTO) As ServiceResponse(Of Integer?) Implements IProcessStatusService.AddStatus
        ' Validation runs before the process is loaded, so an invalid name or icon is reported
        ' even when the process ID does not exist.
        Validate(src)

        ' The status is created through the parent process's Status collection, receiving only the
        ' name and icon from the DTO.
        Dim obj As ProcessStatus = LoadProcess(src.ProcessID).Status.Add(src.Name, src.Icon)

        ' A False result from SetCustomId is reported as a non-unique custom ID, which aborts the
        ' add before Persist is reached.
        If Not obj.SetCustomId(src.CustomID, True) Then Throw New ServiceException(ServiceError.InvalidCustomID, My.Resources._CUSTOM_ID_NOT_UNIQUE)

        obj.Persist()

        ' The Id is read after Persist, so the caller receives the identifier of the stored
        ' status.
        Return New ServiceResponse(Of Integer?)(obj.Id)

    End Function

    '********************************************************************************************
    'DeleteStatus
    '********************************************************************************************
    <SessionOperation()>
    Friend Function DeleteStatus(statusID As Integer) As ServiceResponse Implements IProcessStatusService.DeleteStatus
        Dim obj As ProcessStatus = LoadProcessStatus(statusID)

        ' Decision references are checked before entity references, and the first nonzero count
        ' goes into the message; for example, 3 decision references give UnableToDelete with 3,
        ' whatever the entity count.
        Dim cnt As Long = obj.DecisionCount()

        If cnt > 0 Then Throw New ServiceException(ServiceError.UnableToDelete, My.Resources.PROC_HAS_DECISION_REFS, cnt)

        cnt = obj.EntityCount()

        If cnt > 0 Then Throw New ServiceException(ServiceError.UnableToDelete, My.Resources.PROC_HAS_ENTITY_REFS, cnt)

        obj.Delete()

        Return ServiceResponse.OK

    End Function

    '********************************************************************************************
    'LoadStatus
    '********************************************************************************************
    <SessionOperation()>
    Friend Function LoadStatus(statusID As Integer) As ServiceResponse(Of ProcessStatusDTO) Implements IProcessStatusService.LoadStatus
        ' Passing False skips the in-use lookup, so a single fetch leaves InUse at its default.
        Return New ServiceResponse(Of ProcessStatusDTO)(Convert(LoadProcessStatus(statusID), False))
    End Function

    '********************************************************************************************
    'SaveStatus
    '********************************************************************************************
    <SessionOperation()>
    Friend Function SaveStatus(src As ProcessStatusDTO) As ServiceResponse Implements IProcessStatusService.SaveStatus
        Validate(src)

        ' Value requires the DTO to carry an ID; a DTO without one fails here with an exception
        ' rather than a not-found ServiceException.
        Dim obj As ProcessStatus = LoadProcessStatus(src.ID.Value)

        ' The DTO's ProcessID is not applied, so saving never moves a status to another process.
        obj.Icon = src.Icon

        With obj
            .Name = src.Name
            .Description = src.Description
        End With

        ' The custom ID check comes after the other properties have been assigned on the loaded
        ' object.
        If Not obj.SetCustomId(src.CustomID, True) Then Throw New ServiceException(ServiceError.InvalidCustomID, My.Resources._CUSTOM_ID_NOT_UNIQUE)

        Return ServiceResponse.OK

    End Function

    '********************************************************************************************
    'ListStatuses
    '********************************************************************************************
    <SessionOperation()>
    Friend Function ListStatuses(req As ListStatusesRequest) As ServiceResponse(Of LorroZa.Services.Processes.ProcessStatusCollection) Implements IProcessStatusService.ListStatuses
        Dim parent As Process = LoadProcess(req.ProcessID)

        Dim ret As New LorroZa.Services.Processes.ProcessStatusCollection

        For Each status As ProcessStatus In parent.Status
            ' A blank or whitespace keyword keeps every status; otherwise the match is a
            ' case-insensitive substring, so "pend" matches "Pending".
            If String.IsNullOrWhiteSpace(req.Keyword) OrElse status.Name.IndexOf(req.Keyword, StringComparison.OrdinalIgnoreCase) >= 0 Then
                ' req.InUse decides whether each converted status also runs its InUse query.
                ret.Add(Convert(status, req.InUse))
            End If
        Next

        Return New ServiceResponse(Of LorroZa.Services.Processes.ProcessStatusCollection)(ret)

    End Function

    '********************************************************************************************
    'Convert
    '********************************************************************************************
    Private Shared Function Convert(src As ProcessStatus, inUse As Boolean) As ProcessStatusDTO
        Dim ret As New ProcessStatusDTO With {
            .ID = src.Id,
            .ProcessID = src.Process.Id,
            .CustomID = src.CustomId,
            .Icon = src.Icon,
            .Name = src.Name,
            .Description = src.Description
        }

        ' When inUse is False, ret.InUse keeps whatever default the DTO type gives it.
        If inUse Then ret.InUse = src.InUse()

        Return ret

    End Function

    '********************************************************************************************
    'LoadProcess
    '********************************************************************************************
    Private Shared Function LoadProcess(id As Integer) As Process

        Dim ret As Process = Process.Load(id)

        ' Process.Load returning Nothing becomes ProcessNotFound, so callers never receive a null
        ' process.
        If ret Is Nothing Then Throw New ServiceException(ServiceError.ProcessNotFound, My.Resources.PROC_NOT_FOUND)

        Return ret

    End Function

    '********************************************************************************************
    'LoadProcessStatus
    '********************************************************************************************
    Private Shared Function LoadProcessStatus(id As Integer) As ProcessStatus

        Dim ret As ProcessStatus = ProcessStatus.Load(id)

        If ret Is Nothing Then Throw New ServiceException(ServiceError.ProcessStatusNotFound, My.Resources.PROC_STAT_NOT_FOUND)

        Return ret

    End Function

    '********************************************************************************************
    'Validate
    '********************************************************************************************
    Private Shared Sub Validate(obj As ProcessStatusDTO)

        ' Name and icon are both required and capped at 50 characters, measured on the raw string
        ' including spaces; a 51-character name fails with 50 passed as the message argument.
        If String.IsNullOrWhiteSpace(obj.Name) Then Throw New ServiceException(ServiceError.InvalidName, My.Resources._NAME_REQUIRED)

        If obj.Name.Length > 50 Then
            Throw New ServiceException(ServiceError.InvalidName, My.Resources._NAME_TOO_LONG, 50)
        End If

        If String.IsNullOrWhiteSpace(obj.Icon) Then Throw New ServiceException(ServiceError.InvalidIcon, My.Resources._ICON_REQUIRED)

        If obj.Icon.Length > 50 Then
            Throw New ServiceException(ServiceError.InvalidIcon, My.Resources._ICON_TOO_LONG, 50)
        End If

        ' CustomID is optional, and a blank value skips these checks. Length is tested before the
        ' pattern, so an overlong ID reports TOO_LONG even if it would also fail the pattern.
        If Not String.IsNullOrWhiteSpace(obj.CustomID) Then
            If obj.CustomID.Length > 50 Then
                Throw New ServiceException(ServiceError.InvalidCustomID, My.Resources._CUSTOM_ID_TOO_LONG, 50)

            ElseIf Not Pattern.CustomID.IsMatch(obj.CustomID) Then
                Throw New ServiceException(ServiceError.InvalidCustomID, Pattern.CustomID.GetMessage("Custom ID"))

            End If
        End If

        ' Description is optional, and any non-blank value is limited to 1000 characters.
        If Not String.IsNullOrWhiteSpace(obj.Description) Then
            If obj.Description.Length > 1000 Then
                Throw New ServiceException(ServiceError.DescriptionTooLong, My.Resources._DESC_TOO_LONG, 1000)
            End If
        End If

    End Sub

End Class
End Namespace
