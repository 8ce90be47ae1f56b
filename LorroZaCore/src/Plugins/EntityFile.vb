Imports Sydatra.Data

Namespace Plugins

    ''' <summary>
    ''' The files that plugins keep for an entity; they go with the entity (EntityBase.PreDelete).
    ''' </summary>
    Public NotInheritable Class EntityFile

        Private Sub New()
        End Sub

        Public Shared Sub Purge(ent As EntityBase)
            ' Nothing or an Id of 0 (not yet saved) has no files, so no query is run.
            If ent Is Nothing OrElse ent.Id = 0 Then Exit Sub
            CurrentSession.GetQuery("EntityFile.Purge").SetInt32("id", ent.Id).Execute()
        End Sub

    End Class

End Namespace
