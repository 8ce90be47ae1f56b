' Dialog model for adding entities to a favorites list. Built with entity ids, it loads the
' current user's lists for the client; Save then appends the ids to a chosen list or creates a new
' list with the given name that holds them. The parameterless constructor skips loading, so
' FavoriteLists stays empty.
Imports LorroZa.Core.Security
Imports LorroZa.Core.Queries
Imports Sydatra.Core
Imports LorroZa.Core.Personalization


Namespace Personalization
    Public Class AddToFavoritesDialog

        Public Sub New()

        End Sub

        Public Sub New(ids As List(Of Integer))
            ' A Nothing argument becomes an empty list, so Save passes an empty list rather than
            ' Nothing.
            Me.EntityIds = If(ids, New List(Of Integer))
            Me.Populate()
        End Sub

        Public Property EntityIds As New List(Of Integer)
        Public Property FavoriteLists As New List(Of Object)
        Public Property FavoriteListId As Integer?
        Public Property FavoriteListName As String

        Public Sub Save()

            ' A selected list id takes precedence, and FavoriteListName is used only when no id is
            ' set.
            If FavoriteListId.HasValue Then
                FavoriteListModel.Add(FavoriteListId.Value, EntityIds)
            Else
                FavoriteListModel.Create(FavoriteListName, EntityIds)
            End If
        End Sub

        Public Overloads Function GetClientInitData() As Generic.Dictionary(Of String, Object)
            Dim data As New Generic.Dictionary(Of String, Object)
            data.Add("lists", Me.FavoriteLists)
            Return data
        End Function

        Private Sub Populate()
            For Each fr In FavoriteListModel.List
                Me.FavoriteLists.Add(New With {fr.ID, fr.Name})
            Next
        End Sub

    End Class
End Namespace
