Imports Sydatra.Services

Namespace Settings
    
    ''' <summary>
    ''' Provides access to global settings.
    ''' </summary>
    
    Public NotInheritable Class SettingServiceClient
    Inherits ServiceClient(Of ISettingService)
    Implements ISettingService

        ''' <summary>
        ''' Gets a boolean setting.
        ''' </summary>
        ''' <param name="id">
        ''' The case-insensitive setting ID.
        ''' </param>

        Public Function GetBoolean(ByVal id As String) As ServiceResponse(Of Boolean) Implements ISettingService.GetBoolean
            ' This class keeps no cache of values, so every read here goes to the service as its
            ' own call.
            Return Invoke(Of ServiceResponse(Of Boolean))(Function(service) service.GetBoolean(id))
        End Function

        ''' <summary>
        ''' Gets an integer setting.
        ''' </summary>
        ''' <param name="id">
        ''' The case-insensitive setting ID.
        ''' </param>

        Public Function GetInteger(ByVal id As String) As ServiceResponse(Of Integer) Implements ISettingService.GetInteger
            ' The ID is forwarded as given. The Setting class holds constants for the known IDs.
            Return Invoke(Of ServiceResponse(Of Integer))(Function(service) service.GetInteger(id))
        End Function

        ''' <summary>
        ''' Gets a string setting.
        ''' </summary>
        ''' <param name="id">
        ''' The case-insensitive setting ID.
        ''' </param>

        Public Function GetString(ByVal id As String) As ServiceResponse(Of String) Implements ISettingService.GetString
            Return Invoke(Of ServiceResponse(Of String))(Function(service) service.GetString(id))
        End Function

        ''' <summary>
        ''' Loads a setting.
        ''' </summary>
        ''' <param name="id">
        ''' The case-insensitive setting ID.
        ''' </param>

        Public Function LoadSetting(ByVal id As String) As ServiceResponse(Of SettingDTO) Implements ISettingService.LoadSetting
            ' This returns the whole SettingDTO, with DataType, IsCached and IsRestricted, rather
            ' than only the value.
            Return Invoke(Of ServiceResponse(Of SettingDTO))(Function(service) service.LoadSetting(id))
        End Function

        ''' <summary>
        ''' Sets a boolean setting.
        ''' </summary>
        ''' <param name="id">
        ''' The case-insensitive setting ID.
        ''' </param>

        Public Function SetBoolean(ByVal id As String, ByVal value As Boolean) As ServiceResponse Implements ISettingService.SetBoolean
            ' Each setter sends one value in its own call. Several changes are never grouped into
            ' one request here.
            Return Invoke(Of ServiceResponse)(Function(service) service.SetBoolean(id, value))
        End Function

        ''' <summary>
        ''' Sets an integer setting.
        ''' </summary>
        ''' <param name="id">
        ''' The case-insensitive setting ID.
        ''' </param>

        Public Function SetInteger(ByVal id As String, ByVal value As Integer) As ServiceResponse Implements ISettingService.SetInteger
            Return Invoke(Of ServiceResponse)(Function(service) service.SetInteger(id, value))
        End Function

        ''' <summary>
        ''' Sets a string setting.
        ''' </summary>
        ''' <param name="id">
        ''' The case-insensitive setting ID.
        ''' </param>

        Public Function SetString(ByVal id As String, ByVal value As String) As ServiceResponse Implements ISettingService.SetString
            ' A Nothing value is forwarded as is. The service decides how it is stored.
            Return Invoke(Of ServiceResponse)(Function(service) service.SetString(id, value))
        End Function

        ''' <summary>
        ''' Sets the request URL
        ''' </summary>
        ''' <param name="url">
        ''' The current resquest URL.
        ''' </param>

        Public Function SetRequestURL(ByVal url As String) As ServiceResponse Implements ISettingService.SetRequestURL
            ' The URL is forwarded unchanged. No format check is made before the call.
            Return Invoke(Of ServiceResponse)(Function(service) service.SetRequestURL(url))
        End Function

    End Class

End Namespace
