Imports Sydatra.Server.Services
Imports Sydatra.Services
Imports LorroZa.Core.DataTags
Imports LorroZa.Services.DataTags

Namespace Services.Datatags

  Friend NotInheritable Class DataTagService
    Inherits ServiceHost(Of IDataTagService, DataTagService)
    Implements IDataTagService

    <SessionOperation()> Friend Function ReplaceTags(req As DataTagRequest) As ServiceResponse(Of String) Implements IDataTagService.ReplaceTags
      ' All four session constructor arguments are Nothing.
      Dim handler As DataTagSession = New DataTagSession(Nothing, Nothing, Nothing, Nothing)
      ' A missing RowId becomes 0 through GetValueOrDefault, and the text is returned after the
      ' session has replaced its tags.
      Dim result As String = handler.ReplaceTags(req.Text, req.EntityId, req.RowId.GetValueOrDefault(), Nothing)
      Return New ServiceResponse(Of String)(result)
    End Function

  End Class

End Namespace
