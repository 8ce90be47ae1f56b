Imports Sydatra.Services

Namespace Settings

    ''' <summary>
    ''' Provides access to system flags.
    ''' </summary>
    
    Public NotInheritable Class SystemFlagsServiceClient 
    Inherits ServiceClient(Of ISystemFlagsService)
    Implements ISystemFlagsService

        ''' <summary>
        ''' Loads system flags.
        ''' </summary>

        Public Function LoadSystemFlags() As ServiceResponse(Of SystemFlagsDTO) Implements ISystemFlagsService.LoadSystemFlags
            ' The flags come back as one DTO, so all three are read in a single call.
            Return Invoke(Of ServiceResponse(Of SystemFlagsDTO))(Function(service) service.LoadSystemFlags)
        End Function

        ''' <summary>
        ''' Saves system flags.
        ''' </summary>
        ''' <param name="flags">
        ''' The flags to save.
        ''' </param>

        Public Function SaveSystemFlags(ByVal flags As SystemFlagsDTO) As ServiceResponse Implements ISystemFlagsService.SaveSystemFlags
            ' The whole DTO is sent, and any flag left unset goes as False. Load the current flags
            ' first and change only the ones needed.
            Return Invoke(Of ServiceResponse)(Function(service) service.SaveSystemFlags(flags))
        End Function

    End Class

End Namespace
