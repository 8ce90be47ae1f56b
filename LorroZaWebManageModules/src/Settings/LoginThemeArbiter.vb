' Loads and saves the login page theme through the framework service. Load fetches the theme, maps
' the DTO to a LoginThemeUIO with AutoMapper and stores it as InnerTarget. Commit maps InnerTarget
' back to a DTO and saves it. A service error in either direction is passed to
' RuleViolationManager.Throw.
Imports AutoMapper
Imports Sydatra.Services
Imports LorroZa.Services.Framework
Imports LorroZa.Web.Shared.Modules.Framework
Imports LorroZa.Web.UI.FeatureSets

Namespace Settings

    ''' <summary>
    ''' Logic for the editing of the Login page theme.
    ''' </summary>
    Public Class LoginThemeArbiter
        Inherits Arbiter

#Region " Declarations "

        ''' <summary>
        ''' A local reference to the Framework service.
        ''' </summary>
        Private _frameworkService As IFrameworkService = New FrameworkServiceClient()

#End Region

        Public Property ID As String = Nothing

        Public Sub New()
            ' The target type is identified by the name of the DTO type, not the UIO type.
            TargetType = GetType(LoginThemeDTO).Name
        End Sub

        Public Overrides Sub Load()
            MyBase.Load()

            Dim uio As LoginThemeUIO = Mapper.Map(Of LoginThemeUIO)(GetLoginTheme())

            Me.InnerTarget = uio
        End Sub

        Public Overrides Sub Commit()
            MyBase.Commit()

            ' InnerTarget is passed where a LoginThemeUIO is expected, so it has to hold the
            ' object Load stored, or another of that type.
            SaveTheme(InnerTarget)
        End Sub


#Region " Helper Methods "

        ''' <summary>
        ''' Gets the active Login Theme.
        ''' </summary>
        ''' <returns>The login theme data</returns>
        Private Function GetLoginTheme() As LoginThemeDTO
            Dim response As ServiceResponse(Of LoginThemeDTO) = _frameworkService.LoadLoginTheme()

            If response.HasError Then
                RuleViolationManager.Throw(response.Error)
            End If

            Return response.Data
        End Function

        Private Sub SaveTheme(uio As LoginThemeUIO)
            Dim dto As LoginThemeDTO = Mapper.Map(Of LoginThemeDTO)(uio)
            Dim response As ServiceResponse = _frameworkService.SaveLoginTheme(dto)

            If response.HasError Then
                RuleViolationManager.Throw(response.Error)
            End If
        End Sub
#End Region


    End Class
End Namespace
