' Client proxy for IExtensionService. It inherits ServiceClient and implements the interface, so
' it can stand in for the service. Each method wraps the matching service operation in a lambda
' passed to the inherited Invoke and returns Invoke's ServiceResponse unchanged.
Imports System.ServiceModel
Imports Sydatra.Services


Namespace Extensions

  Public NotInheritable Class ExtensionServiceClient
    Inherits ServiceClient(Of IExtensionService)
    Implements IExtensionService


    Public Function AddExtension(ext As ExtensionDTO) As ServiceResponse(Of Integer?) Implements IExtensionService.AddExtension
      Return Invoke(Function(service) service.AddExtension(ext))

    End Function

    ''' <summary>
    ''' Both extID and confirmed pass through unchanged. The confirmation flag is a plain Boolean
    ''' here, whereas DeleteColumnsRequest carries its Confirmation as a nullable Integer.
    ''' </summary>
    Public Function DeleteExtension(extID As Integer, confirmed As Boolean) As ServiceResponse Implements IExtensionService.DeleteExtension
      Return Invoke(Function(service) service.DeleteExtension(extID, confirmed))

    End Function

    Public Function LoadExtension(extID As Integer) As ServiceResponse(Of ExtensionDTO) Implements IExtensionService.LoadExtension
      Return Invoke(Function(service) service.LoadExtension(extID))

    End Function

    Public Function SaveExtension(ext As ExtensionDTO) As ServiceResponse Implements IExtensionService.SaveExtension
      Return Invoke(Function(service) service.SaveExtension(ext))

    End Function

    ''' <summary>
    ''' The statistics come back as a list of ColumnStatistics entries, each carrying a name and row
    ''' counts.
    ''' </summary>
    Public Function GetExtensionStatistics(extID As Integer) As ServiceResponse(Of ExtensionStatistics) Implements IExtensionService.GetExtensionStatistics
      Return Invoke(Function(service) service.GetExtensionStatistics(extID))

    End Function

    Public Function ListDataExtensions() As ServiceResponse(Of ExtensionCollection) Implements IExtensionService.ListDataExtensions
      ' ListDataExtensions takes no arguments, so it is called without parentheses inside the
      ' lambda.
      Return Invoke(Function(service) service.ListDataExtensions)

    End Function

  End Class

End Namespace
