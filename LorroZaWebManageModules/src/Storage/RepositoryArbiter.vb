' Moves the storage repository settings (root path, files per container and recovery age in days)
' between the storage service and a RepositoryUIO. Load copies the stored values into a new
' RepositoryUIO held as InnerTarget. Commit reloads the stored DTO, overwrites those three fields
' from InnerTarget, saves it and then refreshes the client environment. Service errors from a load
' or a save are passed to RuleViolationManager.Throw.
Imports Sydatra.Client.Environment
Imports Sydatra.Services
Imports LorroZa.Services.Storage
Imports LorroZa.Web.UI.FeatureSets

Namespace Storage
Public Class RepositoryArbiter
    Inherits Arbiter

    Private _storageService As IStorageService = New StorageServiceClient()
    Public Property ID As String = Nothing

    Public Sub New()
        TargetType = GetType(RepositoryDTO).Name
    End Sub

    Public Overrides Sub Load()
        MyBase.Load()
        Dim settings As RepositoryDTO = Nothing
        Dim uio As New RepositoryUIO
        settings = GetSettings()
        uio.FilesPerContainer = settings.FilesPerContainer
        uio.RecoveryAgeDays = settings.RecoveryAgeDays
        uio.RootPath = settings.RootPath
        InnerTarget = uio
    End Sub

    Public Overrides Sub Commit()
        MyBase.Commit()
        Dim dto As RepositoryDTO = GetSettings()
        Dim uio As RepositoryUIO = TryCast(InnerTarget, RepositoryUIO)
        If dto IsNot Nothing Then
            dto.FilesPerContainer = uio.FilesPerContainer
            dto.RecoveryAgeDays = uio.RecoveryAgeDays
            dto.RootPath = uio.RootPath
            SaveSettings(dto)
            ' The refresh runs only when a DTO was reloaded, and only after SaveSettings returns,
            ' so the client environment is re-read after the new repository settings are sent.
            ClientEnvironment.Refresh()
        End If
    End Sub

    Private Function GetSettings() As RepositoryDTO
        Dim dto As RepositoryDTO = Nothing
        Dim response As ServiceResponse(Of RepositoryDTO) = _storageService.LoadRepository()
        ' On error the service error is raised, so Load and Commit report it.
        If response.HasError Then RuleViolationManager.Throw(response.Error) Else dto = response.Data
        Return dto
    End Function

    Private Sub SaveSettings(dto As RepositoryDTO)
        Dim response As ServiceResponse = _storageService.SaveRepository(dto)
        If response.HasError Then RuleViolationManager.Throw(response.Error)
    End Sub

End Class
End Namespace
