' Client-side proxy for the registration service. Each interface member passes a lambda to the
' base class's Invoke. Invoke supplies the service instance, and the lambda calls the same member
' on it with the caller's arguments. No state, checks or caching are added here, so an empty or
' Nothing code or email goes across as given. Whatever Invoke returns is handed straight back.
Imports System.ServiceModel
Imports Sydatra.Services


Namespace Security

#Region " RegistrationServiceClient "

''' -----------------------------------------------------------------------------
''' <summary>
'''     RegistrationServiceClient
''' </summary>
''' -----------------------------------------------------------------------------
Public NotInheritable Class RegistrationServiceClient
    Inherits ServiceClient(Of IRegistrationService)
    Implements IRegistrationService

    Public Function ApproveUser(code As String) As ServiceResponse(Of UserDTO) Implements IRegistrationService.ApproveUser
        Return MyBase.Invoke(Of ServiceResponse(Of UserDTO))(Function(service As IRegistrationService) service.ApproveUser(code))
    End Function

    Public Function GetRegistrationMode() As ServiceResponse(Of RegistrationMode) Implements IRegistrationService.GetRegistrationMode
        Return MyBase.Invoke(Of ServiceResponse(Of RegistrationMode))(Function(service As IRegistrationService) service.GetRegistrationMode())
    End Function

    Public Function RegisterUser(request As RegisterDTO) As ServiceResponse Implements IRegistrationService.RegisterUser
        ' RegisterUser, ResendVerification and VerifyEmailAddress return a plain ServiceResponse
        ' with no payload. ApproveUser returns the user as a UserDTO, and GetRegistrationMode
        ' returns the RegistrationMode.
        Return MyBase.Invoke(Of ServiceResponse)(Function(service As IRegistrationService) service.RegisterUser(request))
    End Function

    Public Function ResendVerification(email As String) As ServiceResponse Implements IRegistrationService.ResendVerification
        Return MyBase.Invoke(Of ServiceResponse)(Function(service As IRegistrationService) service.ResendVerification(email))
    End Function

    Public Function VerifyEmailAddress(code As String) As ServiceResponse Implements IRegistrationService.VerifyEmailAddress
        Return MyBase.Invoke(Of ServiceResponse)(Function(service As IRegistrationService) service.VerifyEmailAddress(code))
    End Function

End Class

#End Region

End Namespace
