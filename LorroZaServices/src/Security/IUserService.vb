' Defines the user-account contract and the UserLicenseType enum. Users have Integer IDs and can
' also be loaded by name. DeleteUsers and SetProperties return a TaskDTO, while ChangeEmailAddress
' takes only the address, with no user ID.
Imports Sydatra
Imports Sydatra.Services
Imports Sydatra.Services.Tasks

Namespace Security

	<ServiceModel.ServiceContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
   Public Interface IUserService

      ''' <summary>
      ''' Eighteen members are numbered 0 to 17 in order, so InvalidDepartment is 17.
      ''' </summary>
      Enum [Error]
         AccountNotFound
         DeleteNotAllowed
         RenameNotAllowed
         UserInUse
         DescriptionTooLong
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
         OperationNotAllowed
         InvalidTitle
         InvalidDepartment
      End Enum

		<ServiceModel.OperationContract>
      Function AddUser(usr As UserDTO) As ServiceResponse(Of Integer?)

		<ServiceModel.OperationContract>
      Function LoadUser(id As Integer) As ServiceResponse(Of UserDTO)

		<ServiceModel.OperationContract>
      Function LoadUserByName(name As String) As ServiceResponse(Of UserDTO)

		<ServiceModel.OperationContract>
      Function SaveUser(usr As UserDTO) As ServiceResponse

		<ServiceModel.OperationContract>
      Function DeleteUsers(req As DeleteUsersRequest) As ServiceResponse(Of TaskDTO)

		<ServiceModel.OperationContract>
      Function SetProperties(req As SetPropertiesRequest) As ServiceResponse(Of TaskDTO)

		<ServiceModel.OperationContract>
      Function ChangeEmailAddress(email As String) As ServiceResponse

		<ServiceModel.OperationContract>
      Function GetUserLogins(req As UserLoginsRequest) As ServiceResponse(Of UserLoginsCollection)
	
	End Interface

	''' <summary>
	''' None is 0, the value of any UserLicenseType that is never set; ReadOnly is bracketed because
	''' it is a keyword.
	''' </summary>
	Public Enum UserLicenseType
		None
		Full
		[ReadOnly]
		GuestUser
		' Other names that the callers use: a full licence, whether counted or unlimited.
		FullPermissions = Full
		Unlimited = Full
		Concurrent = Full
		Dynamic = Full
		Registered = Full
		''' <summary>
		''' Read aliases ReadOnly (2), while GuestUser (3) has no alias.
		''' </summary>
		Read = [ReadOnly]
		Unlicensed = None
	End Enum

End Namespace
