Imports Sydatra.Server.Services
Imports Sydatra.Services
Imports LorroZa.Server.Security
Imports LorroZa.Services.ListData

Namespace Services.ListData

    ''' <summary>
    ''' Hosts the list-data operations. A delete only starts the background task (ListDataTask) and
    ''' returns its id; the task reports each row's result.
    ''' </summary>
    Friend NotInheritable Class ListDataService
        Inherits ServiceHost(Of IListDataService, ListDataService)
        Implements IListDataService

        <ServiceOperation()>
        Friend Function DeleteRows(req As DeleteRequest) As ServiceResponse(Of Guid?) Implements IListDataService.DeleteRows
            ' A read-only licence is refused before any task starts.
            SecurityManager.CheckReadOnly(IListDataService.Error.LicenseReadOnly)
            Return New ServiceResponse(Of Guid?)(ListDataTask.RunDelete(req))
        End Function

    End Class

End Namespace
