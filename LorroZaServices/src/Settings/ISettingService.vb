' Addresses settings by String ID and reads them either whole as a SettingDTO or through typed
' getters for Boolean, Integer and String, each matched by a setter. SetRequestURL stands apart
' from these.
Imports Sydatra.Services

Namespace Settings

   <ServiceModel.ServiceContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
   Public Interface ISettingService

      Enum [Error]
         SettingNotFound
         SettingIsRestricted
      End Enum

      <ServiceModel.OperationContract>
      Function LoadSetting(id As String) As ServiceResponse(Of SettingDTO)

      ''' <summary>
      ''' The typed getters return non-nullable values.
      ''' </summary>
      <ServiceModel.OperationContract>
      Function GetBoolean(id As String) As ServiceResponse(Of Boolean)

      <ServiceModel.OperationContract>
      Function GetInteger(id As String) As ServiceResponse(Of Integer)

      <ServiceModel.OperationContract>
      Function GetString(id As String) As ServiceResponse(Of String)

      <ServiceModel.OperationContract>
      Function SetBoolean(id As String, value As Boolean) As ServiceResponse

      <ServiceModel.OperationContract>
      Function SetInteger(id As String, value As Integer) As ServiceResponse

      <ServiceModel.OperationContract>
      Function SetString(id As String, value As String) As ServiceResponse

      <ServiceModel.OperationContract>
      Function SetRequestURL(url As String) As ServiceResponse

   End Interface

	''' <summary>
	''' Internal is 0 and the default; String, Integer, Boolean and Object are bracketed because
	''' they are keywords.
	''' </summary>
	Public Enum SettingDataType
      Internal
      [String]
      [Integer]
      [Boolean]
      Markup
      [Object]
   End Enum

End Namespace
