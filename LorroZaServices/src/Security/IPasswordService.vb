' Handles passwords: changing one needs the old password, setting one does not, and a reset goes
' from an email to a code that can be validated and then redeemed with a new password. The policy
' is loaded and saved as a DTO or read as a message string.
Imports Sydatra.Services

Namespace Security

	<ServiceModel.ServiceContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
   Public Interface IPasswordService

      Enum [Error]
         PasswordIncorrect
         PasswordIsWeak
         PasswordNotDifferent
         ResetCodeExpired
         ResetCodeNotFound
         UserNotFound
      End Enum

		<ServiceModel.OperationContract>
      Function ChangePassword(username As String, oldPassword As String, newPassword As String) As ServiceResponse

		<ServiceModel.OperationContract>
      Function SetPassword(username As String, newPassword As String) As ServiceResponse

		''' <summary>
		''' Returns no value, so the code later passed to ValidatePasswordResetCode and
		''' ResetPassword does not come back to the caller here.
		''' </summary>
		<ServiceModel.OperationContract>
      Function RequestPasswordReset(email As String) As ServiceResponse

		<ServiceModel.OperationContract>
      Function ResetPassword(code As String, newPassword As String) As ServiceResponse

		<ServiceModel.OperationContract>
      Function ValidatePasswordResetCode(code As String) As ServiceResponse

		<ServiceModel.OperationContract>
      Function LoadPasswordPolicy() As ServiceResponse(Of PasswordPolicyDTO)

		<ServiceModel.OperationContract>
      Function SavePasswordPolicy(policy As PasswordPolicyDTO) As ServiceResponse

		<ServiceModel.OperationContract>
      Function GetPasswordPolicyMessage() As ServiceResponse(Of String)

   End Interface

End Namespace
