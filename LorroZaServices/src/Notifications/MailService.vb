' Declares the mail service's wire types and a client for its operations. MailMessageDTO and its
' collection carry messages, and MailServerSettingsDTO carries the mail server configuration
' exchanged by LoadSettings and SaveSettings. MailServiceClient implements IMailService by passing
' every call, with its arguments unchanged, to the matching operation through the inherited Invoke
' and returning that response. Queued mail requests are deleted or retried either one at a time by
' Guid or all at once.
Imports System
Imports System.Runtime.Serialization

Imports Sydatra
Imports Sydatra.Services
Imports Sydatra.Services.Collections
Imports Sydatra.Services.Tasks

Namespace Notifications

	'********************************************************************************************************************
	'********************************************************************************************************************
	'********************************************************************************************************************
	<DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")> _
	Public NotInheritable Class MailMessageDTO

		<DataMember> Public Property ID As String
		<DataMember> Public Property Name As String
		<DataMember> Public Property Value As String
		''' <summary>
		''' Tags has no initializer, so it is Nothing unless the sender fills it.
		''' </summary>
		<DataMember> Public Property Tags As StringCollection

	End Class

	<CollectionDataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services", ItemName:="Message")> _
	Public NotInheritable Class MailMessageCollection
		Inherits List(Of MailMessageDTO)

		''' <summary>
		''' The parameterless constructor lets the serializer create an empty list before it adds
		''' each Message element.
		''' </summary>
		Public Sub New()
			MyBase.New()
		End Sub
		''' <summary>
		''' Copies the given items into the new list, and a null sequence raises
		''' ArgumentNullException from List.
		''' </summary>
		Public Sub New(items As IEnumerable(Of MailMessageDTO))
			MyBase.New(items)
		End Sub

	End Class

	'********************************************************************************************************************
	'********************************************************************************************************************
	'********************************************************************************************************************
	<DataContract(Name:="MailServerSettings", Namespace:="http://schemas.vendor.example/v5.3.0/services"), Sydatra.Services.HasNotLoggedAttribute()> _
	Public NotInheritable Class MailServerSettingsDTO

		<DataMember> Public Property Server As String
		''' <summary>
		''' These initializers apply only to objects built in code. DataContractSerializer does not
		''' run them on deserialization, so a payload that omits Port arrives as 0 and one that
		''' omits UseSSL arrives as False.
		''' </summary>
		<DataMember> Public Property Port As Integer = 25
		<DataMember> Public Property UseSSL As Boolean = False
		<DataMember> Public Property Username As String
		<DataMember, NotLogged()> Public Property Password As String
		<DataMember> Public Property From As String
		<DataMember> Public Property ReplyTo As String
		''' <summary>
		''' Timeout and MaxRecipients have no initializer, so they are zero unless set.
		''' </summary>
		<DataMember> Public Property Timeout As Integer
		<DataMember> Public Property MaxRecipients As Integer

	End Class

	'********************************************************************************************************************
	'********************************************************************************************************************
	'********************************************************************************************************************
	Public NotInheritable Class MailServiceClient
		Inherits ServiceClient(Of IMailService)
		Implements IMailService

#Region " Mail Service "

		Public Function DeleteAllMailRequests() As Sydatra.Services.ServiceResponse Implements IMailService.DeleteAllMailRequests
			Return Me.Invoke(Function(service) service.DeleteAllMailRequests())
		End Function

		''' <summary>
		''' Mail requests are addressed by Guid here, while MailMessageDTO.ID is a string.
		''' </summary>
		Public Function DeleteMailRequest(requestId As Guid) As Sydatra.Services.ServiceResponse Implements IMailService.DeleteMailRequest
			Return Me.Invoke(Function(service) service.DeleteMailRequest(requestId))
		End Function

		Public Function GetMailRequestCount() As Sydatra.Services.ServiceResponse(Of Long) Implements IMailService.GetMailRequestCount
			Return Me.Invoke(Function(service) service.GetMailRequestCount())
		End Function

		''' <summary>
		''' The settings object returned here is the same type SaveSettings accepts, so a load, edit
		''' and save round trip carries every member, Password included.
		''' </summary>
		Public Function LoadSettings() As Sydatra.Services.ServiceResponse(Of MailServerSettingsDTO) Implements IMailService.LoadSettings
			Return Me.Invoke(Function(service) service.LoadSettings())
		End Function

		Public Function RetryAllMailRequests() As Sydatra.Services.ServiceResponse Implements IMailService.RetryAllMailRequests
			Return Me.Invoke(Function(service) service.RetryAllMailRequests())
		End Function

		Public Function RetryMailRequest(requestId As Guid) As Sydatra.Services.ServiceResponse Implements IMailService.RetryMailRequest
			Return Me.Invoke(Function(service) service.RetryMailRequest(requestId))
		End Function

		Public Function SaveSettings(settings As MailServerSettingsDTO) As Sydatra.Services.ServiceResponse Implements IMailService.SaveSettings
			Return Me.Invoke(Function(service) service.SaveSettings(settings))
		End Function

		''' <summary>
		''' Takes only a recipient address, not a MailServerSettingsDTO, and the response wraps a
		''' TaskDTO instead of a bare status.
		''' </summary>
		Public Function TestSettings(sendTo As String) As Sydatra.Services.ServiceResponse(Of TaskDTO) Implements IMailService.TestSettings
			Return Me.Invoke(Function(service) service.TestSettings(sendTo))
		End Function

#End Region

	End Class


End Namespace
