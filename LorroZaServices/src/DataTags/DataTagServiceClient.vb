' Proxy with the single operation ReplaceTags. It hands Invoke a lambda that forwards the
' DataTagRequest unchanged and returns a String response.
Imports Sydatra.Services
Imports LorroZa.Services.DataTags

Namespace DataTags

    Public NotInheritable Class DataTagServiceClient
        Inherits ServiceClient(Of IDataTagService)
        Implements IDataTagService

#Region " Public Methods "

        Public Function ReplaceTags(req As DataTagRequest) As ServiceResponse(Of String) Implements IDataTagService.ReplaceTags
            Return Me.Invoke(Function(service) service.ReplaceTags(req))
        End Function

#End Region

    End Class

End Namespace
