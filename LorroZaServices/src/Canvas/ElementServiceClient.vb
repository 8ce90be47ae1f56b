' Client-side proxy for the element service. Each method builds a lambda that calls the matching
' IElementService operation with its arguments unchanged. It hands that lambda to the inherited
' Invoke and returns whatever ServiceResponse Invoke produces. No argument checks are done in this
' class.
Imports Sydatra.Services
Imports Sydatra.Services.Contracts
Imports LorroZa.Services.Canvas

Namespace Canvas

    Public NotInheritable Class ElementServiceClient
        Inherits ServiceClient(Of IElementService)
        Implements IElementService

#Region " Public Methods "

        Public Function GetCachedData(req As ElementRequest) As ServiceResponse(Of ElementDTO) Implements IElementService.GetCachedData
            Return Me.Invoke(Function(service) service.GetCachedData(req))
        End Function

        ''' <summary>
        ''' Takes a CreateElementsRequest but answers with an ElementCollection, unlike
        ''' InitDesignElements, which both takes and returns a collection.
        ''' </summary>
        Public Function CreateDesignElements(req As CreateElementsRequest) As ServiceResponse(Of ElementCollection) Implements IElementService.CreateDesignElements
            Return Me.Invoke(Function(service) service.CreateDesignElements(req))
        End Function

        Public Function InitDesignElements(elements As ElementCollection) As ServiceResponse(Of ElementCollection) Implements IElementService.InitDesignElements
            Return Me.Invoke(Function(service) service.InitDesignElements(elements))
        End Function

        Public Function DeleteDesignElements(req As DeleteElementsRequest) As ServiceResponse Implements IElementService.DeleteDesignElements
            Return Me.Invoke(Function(service) service.DeleteDesignElements(req))
        End Function

        ''' <summary>
        ''' Only the element itself is sent, and the response carries an ElementDTO rather than a
        ''' bare pass or fail flag.
        ''' </summary>
        Public Function ValidateElement(element As ElementDTO) As ServiceResponse(Of ElementDTO) Implements IElementService.ValidateElement
            Return Me.Invoke(Function(service) service.ValidateElement(element))
        End Function

#End Region

    End Class

End Namespace
