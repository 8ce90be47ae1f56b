' Services
Imports System.Runtime.Serialization
Imports LorroZa.Services.Notifications

Namespace Jobs

	''' <summary>
	''' Represents the settings that apply to all jobs, such as with whom they should be run.
	''' </summary>
	<DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
	Public NotInheritable Class JobSettingsDTO

		''' <summary>
		''' The account name representing how jobs should be run.
		''' </summary>
		''' <returns>The account name representing how jobs should be run</returns>
		<DataMember()>
		Public Property RunAs As String

		''' <summary>
		''' The message to send if a job fails.
		''' </summary>
		''' <returns>The message to send if a job fails</returns>
		<DataMember()>
		Public Property ErrorMessage As MailMessageDTO

		''' <summary>
		''' The message to send a job completes successfully.
		''' </summary>
		''' <returns>The message to send a job completes successfully</returns>
		<DataMember()>
		Public Property SuccessMessage As MailMessageDTO

	End Class

End Namespace
