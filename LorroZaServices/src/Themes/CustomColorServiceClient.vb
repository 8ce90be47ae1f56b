' Client-side proxy for the custom color service. Each ICustomColorService operation builds a
' lambda that calls the same operation with the caller's arguments, then passes it to the Invoke
' method inherited from ServiceClient. Whatever Invoke returns is handed back as is, so success or
' failure travels in the ServiceResponse and is not inspected here. The class keeps no state, and
' its calls need no particular order.
Imports Sydatra.Services
Imports Sydatra.Services.Contracts
Imports Sydatra.Services.Collections

Namespace Themes
Public NotInheritable Class CustomColorServiceClient : Inherits ServiceClient(Of ICustomColorService) : Implements ICustomColorService

#Region "Methods - Serial Service"

    ''' <summary>
    ''' Creates the specified color, with the properties specified.
    ''' </summary>
    ''' <returns>ServiceResponse</returns>
    Public Function AddColor(ByVal color As ThemeColorDTO) As ServiceResponse Implements ICustomColorService.AddColor
        ' The lambda captures color, and the value is read when Invoke runs the lambda, not when
        ' the lambda is built.
        Return Invoke(Function(ByVal service As ICustomColorService) service.AddColor(color))
    End Function

    Public Function DeleteColors(ByVal colorIDs As StringCollection) As ServiceResponse Implements ICustomColorService.DeleteColors
        Return Invoke(Function(ByVal service As ICustomColorService) service.DeleteColors(colorIDs))
    End Function

    Public Function LoadColor(ByVal colorID As String) As ServiceResponse(Of ThemeColorDTO) Implements ICustomColorService.LoadColor
        Return Invoke(Function(ByVal service As ICustomColorService) service.LoadColor(colorID))
    End Function

    Public Function SaveColor(ByVal color As ThemeColorDTO) As ServiceResponse Implements ICustomColorService.SaveColor
        Return Invoke(Function(ByVal service As ICustomColorService) service.SaveColor(color))
    End Function

    Public Function ListColors() As ServiceResponse(Of CustomColorCollection) Implements ICustomColorService.ListColors
        Return Invoke(Function(ByVal service As ICustomColorService) service.ListColors())
    End Function

    Public Function ExportColors() As ServiceResponse(Of ExportResponse) Implements ICustomColorService.ExportColors

        Return Invoke(Function(ByVal service As ICustomColorService) service.ExportColors())

    End Function

    ''' <summary>
    ''' filePath is passed through as a plain string; this proxy neither checks nor opens it.
    ''' </summary>
    Public Function ImportColors(filePath As String) As ServiceResponse Implements ICustomColorService.ImportColors

        Return Invoke(Function(ByVal service As ICustomColorService) service.ImportColors(filePath))

    End Function

#End Region

End Class
End Namespace
