Imports System
Imports System.ServiceModel
Imports Sydatra.Services
Imports Sydatra.Services.Tasks
Namespace Licensing
  ''' <summary>
  ''' Provides a set of methods for licensing on the web client.
  ''' </summary>
  <ServiceContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
  Public Interface ILicensingService

#Region " Constants "

    ''' <summary>
    ''' EventNotFound is pinned to 0, which is also the default of the type, so an unset Error reads
    ''' as EventNotFound. The rest follow in order up to EnvironmentReleased = 9. Adding a member
    ''' earlier in the list renumbers everything after it.
    ''' </summary>
    Enum [Error]
      EventNotFound = 0
      InvalidInterval
      InvalidServerURL
      InvalidNotifyInterval
      InvalidNotifyOnError
      InvalidLicenseKey
      ''' <summary>
      ''' LicenseNotFound is 6 here but 2 in ILicenseService's Error. The nested enums are distinct
      ''' types, so a value from one means something else in the other.
      ''' </summary>
      LicenseNotFound
      MissingClientID
      MissingInstanceID
      EnvironmentReleased
    End Enum

#End Region

#Region " License SERVICES "

    ''' <summary>
    ''' Returns the environment-specific URL for the Generate page.
    ''' </summary>
    <OperationContract()>
    Function GetGenerateURL() As ServiceResponse(Of String)

    ''' <summary>
    ''' Returns the environment-specific URL for the Release page.
    ''' </summary>
    <OperationContract()>
    Function GetReleaseURL() As ServiceResponse(Of String)

    ''' <summary>
    ''' Returns the environment-specific URL for the Reserve page.
    ''' </summary>
    <OperationContract()>
    Function GetReserveURL() As ServiceResponse(Of String)

    ''' <summary>
    ''' Returns true if the license server has enough licenses to reserve a new environment.
    ''' </summary>
    <OperationContract()>
    Function CanReserve() As ServiceResponse(Of Boolean)

    ''' <summary>
    ''' Releases the current environment.
    ''' </summary>
    <OperationContract()>
    Function Release() As ServiceResponse

    ''' <summary>
    ''' Reserves the current environment.
    ''' </summary>
    <OperationContract()>
    Function Reserve() As ServiceResponse

    ''' <summary>
    ''' Gets the encrypted license key.
    ''' </summary>
    <OperationContract()>
    Function GetLicenseKey() As ServiceResponse(Of String)

    ''' <summary>
    ''' Sets the license key.
    ''' </summary>
    <OperationContract()>
    Function SetLicenseKey(licenseKey As String) As ServiceResponse

#End Region

#Region " Settings SERVICES "

    ''' <summary>
    ''' Loads the licensing settings.
    ''' </summary>
    <OperationContract()>
    Function LoadSettings() As ServiceResponse(Of LicensingSettingsDTO)

    ''' <summary>
    ''' Saves changes to the licensing settings.
    ''' </summary>
    <OperationContract()>
    Function SaveSettings(settings As LicensingSettingsDTO) As ServiceResponse

#End Region

#Region " Event SERVICES "

    ''' <summary>
    ''' Fetches the most recently completed licensing event.
    ''' </summary>
    <OperationContract()>
    Function GetRecentEvent() As ServiceResponse(Of LicensingEventDTO)

#End Region

#Region " Gateway SERVICES "

    ''' <summary>
    ''' Launches a task to update licenses and returns to caller.
    ''' </summary>
    <OperationContract()>
    Function UpdateLicenses() As ServiceResponse(Of TaskDTO)

#End Region

  End Interface
End Namespace
