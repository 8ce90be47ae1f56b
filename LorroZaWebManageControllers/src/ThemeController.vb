' Manages themes through the theme service: listing, copying, deleting, enabling, resetting,
' exporting and importing them, reading the theme colours and replacing a theme's colours. Read
' actions map service DTOs to UI objects with AutoMapper before serialising them. UpdateColors and
' ImportTheme start tasks and answer with only a TaskStart holding the task ID. Imports go through
' GetUploadFilePath, which keeps the file inside the working directory's Uploads folder, and any
' service error goes to RuleViolationManager.Throw before a reply is built.
Imports System.Net
Imports System.Web.Mvc
Imports Sydatra.Client.Tasks
Imports Sydatra.Client.Web.Serialization
Imports Sydatra.Services.Tasks
Imports LorroZa.Services.Themes
Imports LorroZa.Web.Shared.Modules.Themes

Public Class ThemeController
    Inherits ManageAreaController

    '***********************************************************************************************************
    'Variables
    '***********************************************************************************************************
    Private _themeService As IThemeService

    '***********************************************************************************************************
    'Constructor
    '***********************************************************************************************************
    Public Sub New()
        MyBase.New

        _themeService = New ThemeServiceClient
    End Sub

    '***********************************************************************************************************
    'Functions
    '***********************************************************************************************************
    <HttpGet> _
    Public Function List(Optional ByVal enabledOnly As Boolean = False) As ActionResult
        ' enabledOnly defaults to False, so a plain call does not ask the service to limit the
        ' list to enabled themes.
        Return Me.JsonNet(Me.GetThemes(enabledOnly))
    End Function

    <HttpPost> _
    Public Function CopyTheme(ByVal themeId As Guid, ByVal themeName As String) As ActionResult
        Dim themeResponse = _themeService.CopyTheme(themeId, themeName)

        If themeResponse.HasError Then RuleViolationManager.Throw(themeResponse.Error)

        ' The new theme's identifier is whatever the service returns as Data, sent under the key
        ' id.
        Return Me.JsonNet(New With {Key .id = themeResponse.Data})
    End Function

    <HttpDelete> _
    Public Function DeleteTheme(ByVal themeId As Guid) As ActionResult
        Dim response = _themeService.DeleteTheme(themeId)

        If response.HasError Then RuleViolationManager.Throw(response.Error)

        Return New HttpStatusCodeResult(HttpStatusCode.OK)
    End Function

    <HttpPost> _
    Public Function UpdateColors(ByVal themeId As Guid, ByVal content As String) As ActionResult
        ' content is passed through as received, and its format is left to the theme service. The
        ' colours are applied by a task, so the reply is a TaskStart and the change may not be
        ' finished when it arrives.
        Dim themeResponse = _themeService.UpdateColors(themeId, content)

        If themeResponse.HasError Then RuleViolationManager.Throw(themeResponse.Error)

        Return Me.JsonNet(New TaskStart(themeResponse.Data.TaskID))
    End Function

    <HttpGet> _
    Public Function ExportTheme(ByVal themeId As Guid) As ActionResult
        Dim exportResponse = _themeService.ExportTheme(themeId)

        If exportResponse.HasError Then RuleViolationManager.Throw(exportResponse.Error)

        Return Me.File(exportResponse.Data.FilePath, exportResponse.Data.MimeType, exportResponse.Data.FileName)
    End Function

    <HttpPost> _
    Public Function ImportTheme(ByVal themeName As String, ByVal uploadId As String) As ActionResult
        ' GetUploadFilePath runs while the request is built, so an upload ID that resolves outside
        ' the Uploads folder throws ArgumentException before the service is reached.
        Dim importResponse = _themeService.ImportTheme(New ThemeImportRequest With _
        {
            .FilePath = GetUploadFilePath(uploadId),
            .ThemeName = themeName
        })

        If importResponse.HasError Then RuleViolationManager.Throw(importResponse.Error)

        Return Me.JsonNet(New TaskStart(importResponse.Data.TaskID))
    End Function

    <HttpGet> _
    Public Function GetColors() As ActionResult
        ' No theme ID is taken; the collection the service returns is mapped to
        ' ThemeColorCollectionUIO.
        Dim themeColorCollectionResponse = _themeService.GetColors

        If themeColorCollectionResponse.HasError Then RuleViolationManager.Throw(themeColorCollectionResponse.Error)

        Dim themeColors = AutoMapper.Mapper.Map(Of ThemeColorCollectionUIO)(themeColorCollectionResponse.Data)

        Return Me.JsonNet(themeColors)
    End Function

    <HttpPost> _
    Public Function EnableTheme(ByVal themeId As Guid, ByVal enabled As Boolean) As ActionResult
        ' The same action both enables and disables a theme, depending on the enabled flag.
        Dim response = _themeService.SetEnabled(themeId, enabled)

        If response.HasError Then RuleViolationManager.Throw(response.Error)

        Return New HttpStatusCodeResult(HttpStatusCode.OK)
    End Function

    <HttpPost> _
    Public Function ResetTheme(ByVal themeId As Guid) As ActionResult
        Dim response = _themeService.ResetColors(themeId)

        If response.HasError Then RuleViolationManager.Throw(response.Error)

        Return New HttpStatusCodeResult(HttpStatusCode.OK)
    End Function

    '***********************************************************************************************************
    'Methods
    '***********************************************************************************************************
    Private Shared Function GetUploadFilePath(ByVal uploadId As String) As String
        Dim filePath = String.Format("{0}\Uploads\{1}", Sydatra.Client.Environment.ClientEnvironment.WorkingDirectory, uploadId)
        Dim uploadFolder = System.IO.Path.GetFullPath(String.Format("{0}\Uploads\", Sydatra.Client.Environment.ClientEnvironment.WorkingDirectory))

        ' This is the same check as in ThemeColorController. With WorkingDirectory D:\app,
        ' uploadId "t.zip" resolves to D:\app\Uploads\t.zip and passes, while "..\..\t.zip"
        ' resolves to D:\t.zip, outside D:\app\Uploads\, and throws; the comparison ignores case.
        If Not System.IO.Path.GetFullPath(filePath).StartsWith(uploadFolder, StringComparison.OrdinalIgnoreCase) Then
            Throw New ArgumentException("The upload could not be found.", "uploadId")
        End If

        ' The unnormalised joined path is returned, not the resolved one used in the check.
        Return filePath
    End Function

    Private Function GetThemes(ByVal enabledOnly As Boolean) As ThemeCollectionUIO
        Dim themeCollectionResponse = _themeService.ListThemes(enabledOnly)

        If themeCollectionResponse.HasError Then RuleViolationManager.Throw(themeCollectionResponse.Error)

        ' The service's theme collection is mapped to ThemeCollectionUIO, so an AutoMapper mapping
        ' for it must exist.
        Return AutoMapper.Mapper.Map(Of ThemeCollectionUIO)(themeCollectionResponse.Data)
    End Function

End Class
