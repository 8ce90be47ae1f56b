' Exposes the application ID, the AuthenticationMode, and a login that turns CredentialsDTO into a
' UserDTO.
Imports Sydatra.Services

Namespace Security

	<ServiceModel.ServiceContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
   Public Interface ILoginService

      ''' <summary>
      ''' In declaration order the values are 0, 1, 2, 3, 7, 4, 5, 6, 8, so each number from 0 to 8
      ''' is used exactly once.
      ''' </summary>
      Enum [Error]
         AccessDenied
         AccountDisabled
         AccountLocked
         AccountNotApproved
         AccountNotLicensed = 7
         AccountNotVerified = 4
         InvalidCredentials
         PasswordChangeRequired
         UnknownAuthMode = 8
      End Enum

		<ServiceModel.OperationContract>
      Function GetApplicationID() As ServiceResponse(Of String)

		<ServiceModel.OperationContract>
      Function GetAuthenticationMode() As ServiceResponse(Of AuthenticationMode)

		<ServiceModel.OperationContract>
      Function Login(credentials As CredentialsDTO) As ServiceResponse(Of UserDTO)

   End Interface

End Namespace
