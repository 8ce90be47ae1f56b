Imports System
Imports System.ServiceModel
Imports Sydatra.Services
Namespace Framework

  ''' <summary>
  ''' This contract declares no Error enum. Changing the namespace changes the contract's XML
  ''' namespace, which existing clients must match.
  ''' </summary>
  <ServiceContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
  Public Interface IFrameworkService

    ''' <summary>
    ''' Gets the top navigation level of domain configuration values.
    ''' </summary>
    <OperationContract()>
    Function GetFrameworkData() As ServiceResponse(Of FrameworkDTO)

    ''' <summary>
    ''' Loads the current theme for the login/logout pages.
    ''' </summary>
    <OperationContract()>
    Function LoadLoginTheme() As ServiceResponse(Of LoginThemeDTO)

    ''' <summary>
    ''' Saves changes to the login theme.
    ''' </summary>
    <OperationContract()>
    Function SaveLoginTheme(theme As LoginThemeDTO) As ServiceResponse

  End Interface
End Namespace
