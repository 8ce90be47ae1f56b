' Deletes a stored favorite list item by its integer id; when no item loads for that id, nothing
' happens.
Imports LorroZa.Core.Personalization
Imports LorroZa.Web.Shared.Modules
Imports Sydatra.Core
Imports Sydatra.Core.Internals

Public Class FavoriteModel

    Public Shared Sub Delete(ByVal id As Integer)
        Dim favorite As FavoriteListItem = PersistableBase(Of FavoriteListItem, Integer).Load(id)
        If favorite IsNot Nothing Then
            favorite.Delete()
        End If
    End Sub

End Class
