' Moves the password policy between a password service and a PasswordPolicyUIO, which it holds as
' the arbiter's inner target. Load fetches the service's policy and copies its five minimum counts
' into a new UIO. Commit fetches the policy again and overlays those five counts from the inner
' target. It then saves the result, so any other policy fields keep the values the service
' returned. Service errors go to RuleViolationManager.Throw and are not returned.
Imports System.Web.Mvc
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Services.Security
Imports Sydatra.Services

Namespace Security
    Public Class PasswordPolicyArbiter
        Inherits Arbiter

        ''' <summary>
        ''' Each arbiter instance creates its own service client.
        ''' </summary>
        Private _passwordService As IPasswordService = New PasswordServiceClient()

        ' Properties
        Public Property ID As String = Nothing

        Public Sub New()
            ' Stores the type name PasswordPolicyUIO, not the Type itself.
            MyBase.TargetType = GetType(PasswordPolicyUIO).Name
        End Sub

        ' Load/Save Methods
        Public Overrides Sub Load()
            MyBase.Load()
            Dim settingsDTO As PasswordPolicyDTO = Nothing
            Dim policyUIO As New PasswordPolicyUIO()

            settingsDTO = GetSettings()

            policyUIO.MinDigits = settingsDTO.MinDigits
            policyUIO.MinLength = settingsDTO.MinLength
            policyUIO.MinLower = settingsDTO.MinLower
            policyUIO.MinSpecial = settingsDTO.MinSpecial
            policyUIO.MinUpper = settingsDTO.MinUpper

            MyBase.InnerTarget = policyUIO
        End Sub

        Public Overrides Sub Commit()
            MyBase.Commit()
            ' Fetched again here rather than cached from Load, so the saved DTO starts from the
            ' service's current values.
            Dim settingsDTO As PasswordPolicyDTO = GetSettings()
            Dim policyUIO As PasswordPolicyUIO = TryCast(MyBase.InnerTarget, PasswordPolicyUIO)

            ' If the service returns no policy, nothing is saved.
            If settingsDTO IsNot Nothing Then
                settingsDTO.MinDigits = policyUIO.MinDigits
                settingsDTO.MinLength = policyUIO.MinLength
                settingsDTO.MinLower = policyUIO.MinLower
                settingsDTO.MinSpecial = policyUIO.MinSpecial
                settingsDTO.MinUpper = policyUIO.MinUpper

                SaveSettings(settingsDTO)
            End If
        End Sub

        ''' <summary>
        ''' On success returns response.Data. On error passes response.Error to
        ''' RuleViolationManager.Throw.
        ''' </summary>
        Private Function GetSettings() As PasswordPolicyDTO
            Dim result As PasswordPolicyDTO = Nothing
            Dim response As ServiceResponse(Of PasswordPolicyDTO) = _passwordService.LoadPasswordPolicy()

            ' A service error is raised as a rule violation, not returned to the caller.
            If Not response.HasError Then
                result = response.Data
            Else
                RuleViolationManager.Throw(response.Error)
            End If

            Return result
        End Function

        ''' <summary>
        ''' Only the error flag of the save response is checked.
        ''' </summary>
        Private Sub SaveSettings(ByVal dto As PasswordPolicyDTO)
            Dim response As ServiceResponse = _passwordService.SavePasswordPolicy(dto)

            If response.HasError Then
                RuleViolationManager.Throw(response.Error)
            End If
        End Sub

    End Class

End Namespace
