Imports System
Imports System.ServiceModel
Imports Sydatra.Services
Imports Sydatra.Services.Tasks
Namespace Notifications
  ''' <summary>
  ''' Provides a set of methods for testing mail server settings.
  ''' </summary>
  <ServiceContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
  Public Interface IMailService

#Region " SETTINGS SERVICES "

    ''' <summary>
    ''' Loads the mail server settings.
    ''' </summary>
    <OperationContract()>
    Function LoadSettings() As ServiceResponse(Of MailServerSettingsDTO)

    ''' <summary>
    ''' Saves the mail server settings.
    ''' </summary>
    <OperationContract()>
    Function SaveSettings(settings As MailServerSettingsDTO) As ServiceResponse

    ''' <summary>
    ''' Sends a test message.
    ''' </summary>
    <OperationContract()>
    Function TestSettings(sendTo As String) As ServiceResponse(Of TaskDTO)

#End Region

#Region " REQUEST SERVICES "

    ''' <summary>
    ''' Deletes a mail request.
    ''' </summary>
    <OperationContract()>
    Function DeleteMailRequest(requestId As Guid) As ServiceResponse

    ''' <summary>
    ''' Deletes all mail requests
    ''' </summary>
    <OperationContract()>
    Function DeleteAllMailRequests() As ServiceResponse

    ''' <summary>
    ''' Retries to send a specific request. The request will be set to failed again if the request does not succeed.
    ''' </summary>
    <OperationContract()>
    Function RetryMailRequest(requestId As Guid) As ServiceResponse

    ''' <summary>
    ''' Set all failed requests to retry.
    ''' </summary>
    <OperationContract()>
    Function RetryAllMailRequests() As ServiceResponse

    ''' <summary>
    ''' Gets the current number of requests that remain to be sent.
    ''' </summary>
    <OperationContract()>
    Function GetMailRequestCount() As ServiceResponse(Of Long)

#End Region

  End Interface
End Namespace
