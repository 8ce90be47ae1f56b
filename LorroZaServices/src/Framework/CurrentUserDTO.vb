' Services
Imports System.Runtime.Serialization

Namespace Framework

	''' <summary>
	''' Data contract for the user record carried in FrameworkDTO.CurrentUser.
	''' </summary>
	<DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
	Public NotInheritable Class CurrentUserDTO

		<DataMember()>
		Public Property ID As Integer


		<DataMember()>
		Public Property AccountName As String

		<DataMember()>
		Public Property DisplayName As String

		''' <summary>
		''' True marks the user as an administrator.
		''' </summary>
		<DataMember()>
		Public Property IsAdmin As Boolean

	End Class

End Namespace
