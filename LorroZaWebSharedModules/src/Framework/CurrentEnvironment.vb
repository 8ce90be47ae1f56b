' Keeps one framework snapshot per HTTP request. The first read of Instance constructs the object,
' and its constructor fetches the framework data from the framework service and maps it to
' FrameworkUIO with AutoMapper. The object is then stored in the request's Items, so later reads
' in the same request reuse it without calling the service again. Instance therefore needs a
' current HTTP context.
Imports System.Web
Imports AutoMapper
Imports Sydatra.Services
Imports LorroZa.Services.Framework
Imports FrameworkServices = LorroZa.Services.Framework

Namespace Framework
    Public Class CurrentEnvironment
#Region " Instance Methods "
        Private Shared CURRENT_ENVIRONMENT_KEY As String = "CurrentEnvironment"

        Private _frameworkService As IFrameworkService = New FrameworkServices.FrameworkServiceClient()
        Private _frameworkData As FrameworkUIO = Nothing

        Public Sub New()
            LoadFrameworkData()
        End Sub

        Public Shared ReadOnly Property Instance As CurrentEnvironment
            Get
                EnsureInstance()
                Return TryCast(HttpContext.Current.Items(CURRENT_ENVIRONMENT_KEY), CurrentEnvironment)
            End Get
        End Property

        Public ReadOnly Property Framework As FrameworkUIO
            Get
                Return _frameworkData
            End Get
        End Property

        Private Shared Sub EnsureInstance()
            If Not HttpContext.Current.Items.Contains(CURRENT_ENVIRONMENT_KEY) Then
                ' The instance is created and loaded here, so any service failure surfaces during
                ' the first Instance read of the request.
                HttpContext.Current.Items(CURRENT_ENVIRONMENT_KEY) = New CurrentEnvironment()
            End If
        End Sub

        Private Sub LoadFrameworkData()
            Dim response As ServiceResponse(Of FrameworkServices.FrameworkDTO) = _frameworkService.GetFrameworkData()

            ' An errored response goes to RuleViolationManager.Throw before its data is mapped.
            If response.HasError Then
                RuleViolationManager.Throw(response.[Error])
            End If

            Dim curFrameworkData As FrameworkUIO = Mapper.Map(Of FrameworkUIO)(response.Data)
            _frameworkData = curFrameworkData
        End Sub

#End Region
    End Class
End Namespace
