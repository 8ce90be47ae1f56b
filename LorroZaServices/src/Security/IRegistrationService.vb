' Covers self-registration: reading the RegistrationMode, registering with a RegisterDTO,
' resending or confirming email verification, and approving by code. Of these, only ApproveUser
' yields a UserDTO.
Imports Sydatra.Services

Namespace Security

	<ServiceModel.ServiceContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
   Public Interface IRegistrationService

      ''' <summary>
      ''' Sixteen members are numbered 0 to 15 in order, so RegistrationDisabled is the default 0.
      ''' </summary>
      Enum [Error]
         RegistrationDisabled
         ApprovalCodeNotFound
         VerificationCodeExpired
         VerificationCodeNotFound
         EmailDomainNotAllowed
         EmailInvalid
         EmailNotUnique
         EmailRequired
         EmailTooLong
         FirstNameTooLong
         LastNameTooLong
         NameNotUnique
         NameRequired
         NameTooLong
         PasswordIsWeak
         PasswordRequired
      End Enum

		<ServiceModel.OperationContract>
      Function GetRegistrationMode() As ServiceResponse(Of RegistrationMode)

		<ServiceModel.OperationContract>
      Function RegisterUser(req As RegisterDTO) As ServiceResponse

		<ServiceModel.OperationContract>
      Function ResendVerification(email As String) As ServiceResponse

		<ServiceModel.OperationContract>
      Function VerifyEmailAddress(code As String) As ServiceResponse

		<ServiceModel.OperationContract>
      Function ApproveUser(code As String) As ServiceResponse(Of UserDTO)

   End Interface

	''' <summary>
	''' Aliases map AutoApprove and Immediate to Enabled (2), and AwaitApproval and Approval to
	''' RequiresApproval (1).
	''' </summary>
	Public Enum RegistrationMode
      Disabled
      RequiresApproval
      Enabled
      ' Other names that the callers use.
      AutoApprove = Enabled
      AwaitApproval = RequiresApproval
      Immediate = Enabled
      Approval = RequiresApproval
   End Enum

End Namespace
