' Serves a GET action that fetches framework data from a service client, passes any service error
' to RuleViolationManager, and returns the data mapped to FrameworkUIO as JSON.
Imports System.Web.Mvc
Imports AutoMapper
Imports LorroZa.Services.Framework
Imports Sydatra.Client.Web.Serialization
Imports LorroZa.Web
Imports LorroZa.Web.Shared.Modules.Framework

Public Class FrameworkController
    Inherits SharedAreaController

    Private _frameworkService As IFrameworkService

    Public Sub New()
        ' Each controller instance builds its own service client, since none is passed in.
        _frameworkService = New FrameworkServiceClient()
    End Sub

    <HttpGet>
    Public Function StartUp() As ActionResult
        Dim response = _frameworkService.GetFrameworkData()
        If (response.HasError) Then
            RuleViolationManager.Throw(response.Error)
        End If
        Return JsonNetResult.GetResult(Mapper.Map(Of FrameworkUIO)(response.Data))
    End Function

End Class
