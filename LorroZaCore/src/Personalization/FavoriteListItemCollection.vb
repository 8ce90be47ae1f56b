' Holds the items of one favorite list, with entity ID acting as the key. Add returns the existing
' item for a known entity instead of creating a duplicate. Delete by entity ID reports whether
' anything was removed. Both rely on Find, a linear scan of the loaded items.
Imports Sydatra.Core.Internals

Namespace Personalization

  Public NotInheritable Class FavoriteListItemCollection
    Inherits SetCollection(Of FavoriteList, FavoriteListItem)

#Region "Constructors"

    Protected Sub New()
    End Sub

    Friend Sub New(parent As FavoriteList)
      MyBase.New(parent)
    End Sub

#End Region

#Region "Methods"

    Public Function Add(entityID As Integer) As FavoriteListItem

      Dim item As FavoriteListItem = Me.Find(entityID)
      If (item Is Nothing) Then
        item = New FavoriteListItem(Me.Parent, entityID)
        ' The new item is persisted before it joins the in-memory set.
        item.Persist()
        Me.Items.Add(item)
      End If

      Return item

    End Function

    ''' <summary>
    ''' Returns False when no item has the entity ID. Otherwise it returns the result of the base
    ''' Delete for that item.
    ''' </summary>
    Public Overloads Function Delete(entityID As Integer) As Boolean

      Dim item As FavoriteListItem = Me.Find(entityID)
      If (item Is Nothing) Then
        Return False
      Else
        Return MyBase.Delete(item)
      End If

    End Function

    ''' <summary>
    ''' This is a linear scan, so the cost grows with the list size. It returns the first match or
    ''' Nothing.
    ''' </summary>
    Private Function Find(entityID As Integer) As FavoriteListItem
      For Each item As FavoriteListItem In Me.Items
        If (item.EntityId = entityID) Then Return item
      Next
      Return Nothing
    End Function

#End Region

  End Class

End Namespace
