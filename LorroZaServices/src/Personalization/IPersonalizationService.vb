Imports System
Imports System.ServiceModel
Imports Sydatra.Services
Namespace Personalization
  ''' <summary>
  ''' Provides a set of methods for managing personalization of the user experience.
  ''' </summary>
  <ServiceContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
  Public Interface IPersonalizationService

    ''' <summary>
    ''' UserNotFound is the only member and is 0, the default of the type, so an unset Error reads
    ''' as UserNotFound.
    ''' </summary>
    Enum [Error]
      UserNotFound
    End Enum

    ''' <summary>
    ''' Loads the preferences for a specific user.
    ''' </summary>
    <OperationContract()>
    Function LoadPreferences(userID As Integer) As ServiceResponse(Of PreferencesDTO)

    ''' <summary>
    ''' Saves changes to the current user's preferences.
    ''' </summary>
    <OperationContract()>
    Function SavePreferences(prefs As PreferencesDTO) As ServiceResponse

  End Interface
End Namespace
