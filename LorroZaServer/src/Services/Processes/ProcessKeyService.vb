' Serves remote requests to load, list and update process keys by turning domain keys into DTOs
' and applying DTO edits back to them. Each public operation loads its domain object through a
' helper that raises a field-tagged ServiceException when the record is missing. SaveKey first
' runs Validate, which trims the incoming DTO in place. It then copies the scalar fields and
' reconciles the hidden-folder set against the stored key.
Imports Sydatra.Server.Services
Imports Sydatra.Services
Imports LorroZa.Services.Processes

Namespace Services.Processes

  ''' <summary>
  ''' Provides an implementation of <see cref="IProcessKeyService"/> that services requests from remote clients.
  ''' </summary>
  Friend NotInheritable Class ProcessKeyService
    Inherits ServiceHost(Of IProcessKeyService, ProcessKeyService)
    Implements IProcessKeyService

    <SessionOperation()> _
    Friend Function LoadKey(ByVal keyID As Integer) As ServiceResponse(Of ProcessKeyDTO) Implements IProcessKeyService.LoadKey
      Dim obj As ProcessKeyDTO

      Try
        obj = Convert(LoadProcessKey(keyID), True)
        Return New ServiceResponse(Of ProcessKeyDTO)(obj)
      Catch
        Throw
      End Try

    End Function

    <SessionOperation()> _
    Friend Function SaveKey(ByVal src As ProcessKeyDTO) As ServiceResponse Implements IProcessKeyService.SaveKey
      Dim key As LorroZa.Core.Processes.ProcessKey
      Dim oldIDs, newIDs As HashSet(Of Integer)

      Try
        ' Validation runs before any load, so a malformed request fails without touching the
        ' stored key. It also trims Name, Icon, Description and CustomID in place, and the trimmed
        ' values are what get assigned below.
        Validate(src)

        key = LoadProcessKey(src.ID)

        ' SetCustomId returns False when the ID is not unique, and that result is reported against
        ' the CustomID field.
        If Not key.SetCustomId(src.CustomID, True) Then _
          Throw New ServiceException(ErrorField.CustomID, My.Resources._CUSTOM_ID_NOT_UNIQUE)
        key.Icon = src.Icon
        key.Name = src.Name
        key.Description = src.Description

        ' Despite the names, oldIDs holds the client's requested folder IDs and newIDs holds the
        ' key's current ones. For example, with requested {1,2} and current {2,3}, folder 1 is
        ' added and folder 3 is removed.
        oldIDs = New HashSet(Of Integer)(src.HiddenFolderIDs)
        newIDs = New HashSet(Of Integer)(From f In key.HiddenFolders Select f.Folder.Id)

        For Each fid In oldIDs
          If Not newIDs.Contains(fid) Then key.HiddenFolders.Add(fid)
        Next

        For Each fid In newIDs
          If Not oldIDs.Contains(fid) Then key.HiddenFolders.Remove(fid)
        Next

        Return ServiceResponse.OK
      Catch
        Throw
      End Try

    End Function

    <SessionOperation()> _
    Friend Function ListKeys(ByVal procID As Integer) As ServiceResponse(Of ProcessKeyCollection) Implements IProcessKeyService.ListKeys
      Dim proc As LorroZa.Core.Processes.Process
      Dim dtos As ProcessKeyCollection

      Try
        proc = LoadProcess(procID)

        dtos = New ProcessKeyCollection
        ' Keys are converted without folders, so list entries leave HiddenFolderIDs and
        ' HiddenFoldersEnabled unset.
        For Each key In proc.ListKeys
          dtos.Add(Convert(key, False))
        Next

        Return New ServiceResponse(Of ProcessKeyCollection)(dtos)
      Catch
        Throw
      End Try

    End Function

    Private Shared Function Convert(ByVal src As LorroZa.Core.Processes.ProcessKey, ByVal folders As Boolean) As ProcessKeyDTO
      Dim dto As New ProcessKeyDTO With
      {
        .ID = src.Id,
        .ParentID = src.Process.Id,
        .ProcessID = src.Process.Id,
        .EntityTypeID = src.Process.EntityType.Id,
        .CustomID = src.CustomId,
        .Icon = src.Icon,
        .Name = src.Name,
        .Description = src.Description
      }

      With dto
        If folders Then
          .HiddenFolderIDs = New Sydatra.Services.Collections.IntegerCollection
          For Each folder In src.HiddenFolders
            .HiddenFolderIDs.Add(folder.Folder.Id)
          Next
          ' Read from system flags on each conversion, so it reflects the global setting rather
          ' than the key.
          .HiddenFoldersEnabled = LorroZa.Core.Settings.SystemFlags.Load.ProcessKeyHiddenFolders
        End If
      End With

      Return dto
    End Function

    Private Shared Function LoadProcess(ByVal id As Integer) As LorroZa.Core.Processes.Process
      Dim proc As LorroZa.Core.Processes.Process

      proc = LorroZa.Core.Processes.Process.Load(id)
      If proc Is Nothing Then _
        Throw New ServiceException(ErrorField.ParentID, My.Resources.PROC_NOT_FOUND)

      Return proc
    End Function

    Private Shared Function LoadProcessKey(ByVal id As Integer) As LorroZa.Core.Processes.ProcessKey
      Dim key As LorroZa.Core.Processes.ProcessKey

      key = LorroZa.Core.Processes.ProcessKey.Load(id)
      If key Is Nothing Then _
        Throw New ServiceException(ErrorField.ID, My.Resources.PROC_KEY_NOT_FOUND)

      Return key
    End Function

    Private Shared Sub Validate(ByVal obj As ProcessKeyDTO)
      With obj
        ' Name and Icon are required. Description and CustomID are optional, and whitespace-only
        ' values for those two are left untrimmed and unchecked. Length limits apply after
        ' trimming, so "  Intake  " counts as 6 characters.
        If String.IsNullOrWhiteSpace(.Name) Then _
          Throw New ServiceException(ErrorField.Name, My.Resources._NAME_REQUIRED)
        .Name = .Name.Trim
        If .Name.Length > 50 Then _
          Throw New ServiceException(ErrorField.Name, My.Resources._NAME_TOO_LONG, 50)

        If String.IsNullOrWhiteSpace(.Icon) Then
          Throw New ServiceException(ErrorField.Icon, My.Resources._ICON_REQUIRED)
        End If
        .Icon = .Icon.Trim
        If .Icon.Length > 50 Then _
          Throw New ServiceException(ErrorField.Icon, My.Resources._ICON_TOO_LONG, 50)

        If Not String.IsNullOrWhiteSpace(.Description) Then
          .Description = .Description.Trim
          If .Description.Length > 1000 Then _
            Throw New ServiceException(ErrorField.Description, My.Resources._DESC_TOO_LONG, 1000)
        End If

        If Not String.IsNullOrWhiteSpace(.CustomID) Then
          .CustomID = .CustomID.Trim
          If .CustomID.Length > 50 Then _
            Throw New ServiceException(ErrorField.CustomID, My.Resources._CUSTOM_ID_TOO_LONG, 50)
          If Not Sydatra.Core.Internals.Pattern.CustomID.IsMatch(.CustomID) Then _
            Throw New ServiceException(ErrorField.CustomID, Sydatra.Core.Internals.Pattern.CustomID.GetMessage("Custom ID"))
        End If
      End With
    End Sub

  End Class

End Namespace
