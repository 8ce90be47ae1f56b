' Manages the theme colour sets through the colour service. Custom colours can be listed, loaded,
' added, saved and deleted, and either the branding set or the custom set can be exported as a
' file or imported from an upload. AutoMapper converts between the service DTOs and the UI objects
' in both directions, so those mappings must be configured before these actions run. Imports first
' resolve the upload ID to a file in the working directory's Uploads folder, and service errors go
' to RuleViolationManager.Throw.
Imports System.Net
Imports System.Web.Mvc
Imports Sydatra.Client.Web.Serialization
Imports LorroZa.Services.Themes
Imports LorroZa.Web.Shared.Modules.Themes

Public Class ThemeColorController
    Inherits ManageAreaController

    '***********************************************************************************************************
    'Variables
    '***********************************************************************************************************
    Private _colorService As ColorServiceClient

    '***********************************************************************************************************
    'Constructor
    '***********************************************************************************************************
    Public Sub New()
        MyBase.New

        _colorService = New ColorServiceClient
    End Sub

    '***********************************************************************************************************
    'Functions
    '***********************************************************************************************************
    <HttpGet> _
    Public Function ListCustomColors() As ActionResult
        Dim customColorResponse = _colorService.GetCustomColors

        If customColorResponse.HasError Then RuleViolationManager.Throw(customColorResponse.Error)

        Dim customColors = AutoMapper.Mapper.Map(Of CustomColorCollectionUIO)(customColorResponse.Data)

        Return Me.JsonNet(customColors)
    End Function

    <HttpPost> _
    Public Function AddCustomColor(ByVal color As CustomColorUIO) As ActionResult
        Dim customColorDTO = AutoMapper.Mapper.Map(Of CustomColorDTO)(color)
        Dim response = _colorService.AddCustomColor(customColorDTO)

        If response.HasError Then RuleViolationManager.Throw(response.Error)

        ' The reply echoes the posted colour as received, not anything the service returned.
        Return Me.JsonNet(color)
    End Function

    <HttpDelete> _
    Public Function DeleteCustomColor(ByVal colorIds As List(Of String)) As ActionResult
        ' Several colours can be deleted in one call; their string IDs are copied into a
        ' StringCollection for the service.
        Dim response = _colorService.DeleteCustomColors(New Sydatra.Services.Collections.StringCollection(colorIds))

        If response.HasError Then RuleViolationManager.Throw(response.Error)

        Return New HttpStatusCodeResult(HttpStatusCode.OK)
    End Function

    <HttpPost> _
    Public Function SaveCustomColor(ByVal color As CustomColorUIO) As ActionResult
        Dim customColorDTO = AutoMapper.Mapper.Map(Of CustomColorDTO)(color)
        Dim response = _colorService.SaveCustomColor(customColorDTO)

        If response.HasError Then RuleViolationManager.Throw(response.Error)

        Return New HttpStatusCodeResult(HttpStatusCode.OK)
    End Function

    <HttpGet> _
    Public Function LoadCustomColor(ByVal colorId As String) As ActionResult
        ' colorId is a string key, the same kind of ID that DeleteCustomColor takes.
        Dim loadCustomColorResponse = _colorService.LoadCustomColor(colorId)

        If loadCustomColorResponse.HasError Then RuleViolationManager.Throw(loadCustomColorResponse.Error)

        Dim customColor = AutoMapper.Mapper.Map(Of CustomColorUIO)(loadCustomColorResponse.Data)

        Return Me.JsonNet(customColor)
    End Function

    <HttpGet> _
    Public Function ExportColors(ByVal type As ColorType) As ActionResult
        Dim exportResponse As Sydatra.Services.ServiceResponse(Of Sydatra.Services.Contracts.ExportResponse) = Nothing

        ' ColorType has two members, and each picks its own export call; both calls return the
        ' same ExportResponse shape.
        Select Case type
            Case ColorType.Branding
                exportResponse = _colorService.ExportBrandingColors()
            Case ColorType.Custom
                exportResponse = _colorService.ExportCustomColors()
        End Select

        If exportResponse.HasError Then RuleViolationManager.Throw(exportResponse.Error)

        ' The file is served from the path the service reports, with the MIME type and download
        ' name it also reports.
        Return Me.File(exportResponse.Data.FilePath, exportResponse.Data.MimeType, exportResponse.Data.FileName)
    End Function

    <HttpPost> _
    Public Function ImportColors(ByVal uploadId As String, ByVal type As ColorType) As ActionResult
        ' The path is resolved and checked before either import is called, so a bad uploadId stops
        ' the request with an ArgumentException.
        Dim filePath = GetUploadFilePath(uploadId)
        Dim themeColorResponse As Sydatra.Services.ServiceResponse = Nothing

        Select Case type
            Case ColorType.Branding
                themeColorResponse = _colorService.ImportBrandingColors(filePath)
            Case ColorType.Custom
                themeColorResponse = _colorService.ImportCustomColors(filePath)
        End Select

        If themeColorResponse.HasError Then RuleViolationManager.Throw(themeColorResponse.Error)

        Return New HttpStatusCodeResult(HttpStatusCode.OK)
    End Function

    Private Shared Function GetUploadFilePath(ByVal uploadId As String) As String
        ' The raw joined path is what gets returned; only the check below uses the normalised
        ' form.
        Dim filePath = String.Format("{0}\Uploads\{1}", Sydatra.Client.Environment.ClientEnvironment.WorkingDirectory, uploadId)
        Dim uploadFolder = System.IO.Path.GetFullPath(String.Format("{0}\Uploads\", Sydatra.Client.Environment.ClientEnvironment.WorkingDirectory))

        ' GetFullPath collapses any "..". With WorkingDirectory C:\w, uploadId "a.json" gives
        ' C:\w\Uploads\a.json and passes, while "..\a.json" gives C:\w\a.json, which lacks the
        ' C:\w\Uploads\ prefix and throws. The trailing backslash on the folder also keeps a
        ' sibling folder such as C:\w\Uploads2\ from matching.
        If Not System.IO.Path.GetFullPath(filePath).StartsWith(uploadFolder, StringComparison.OrdinalIgnoreCase) Then
            Throw New ArgumentException("The upload could not be found.", "uploadId")
        End If

        Return filePath
    End Function

    '***********************************************************************************************************
    'Enumerators
    '***********************************************************************************************************
    Public Enum ColorType
        Branding
        Custom
    End Enum

End Class
