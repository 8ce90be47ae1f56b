' Keeps a capped list of integer ids, where Insert moves an id to the front, and resolves the ids
' to DTOs through the derived GetValueMap; Truncate applies the cap after Insert and before
' GetValues.
Imports LorroZa.Services.Framework

Namespace Personalization

  Public MustInherit Class RecentItemsList
    Implements IEnumerable(Of Integer)

    Private _maxSize As Integer?
    Protected ReadOnly Items As List(Of Integer) = New List(Of Integer)

    Protected MustOverride Function GetMaxSize() As Integer

    Protected ReadOnly Property MaxSize As Integer
      Get
        ' Read once and cached for the life of the instance.
        If Not _maxSize.HasValue Then
          _maxSize = GetMaxSize()
        End If
        Return _maxSize.Value
      End Get
    End Property

    Public Sub Add(ByVal item As Integer)
      Items.Add(item)
    End Sub

    Public Sub Insert(ByVal item As Integer)
      ' Removing first moves an existing id to the front instead of duplicating it; e.g. [3,5,7]
      ' with Insert(7) gives [7,3,5].
      Items.Remove(item)
      Items.Insert(0, item)
      Truncate()
    End Sub

    Protected MustOverride Function GetValueMap() As Dictionary(Of Integer, ItemDTO)

    Public Function GetValues() As ItemCollection
      Dim results As ItemCollection = New ItemCollection
      Truncate()
      If Items.Count = 0 Then
        Return results
      End If
      Dim map As Dictionary(Of Integer, ItemDTO) = GetValueMap()
      For Each id As Integer In Items.ToList
        Dim dto As ItemDTO = Nothing
        If map.TryGetValue(id, dto) Then
          results.Add(dto)
        Else
          ' Ids with no DTO are pruned from the list itself; iterating a ToList copy keeps this
          ' removal from breaking the loop.
          Items.Remove(id)
        End If
      Next id
      Return results
    End Function

    Public Function GetEnumerator() As IEnumerator(Of Integer) Implements IEnumerable(Of Integer).GetEnumerator
      Return Items.GetEnumerator()
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
      Return GetEnumerator()
    End Function

    Protected Sub Truncate()
      If (Items.Count > MaxSize) Then
        Items.RemoveRange(MaxSize, (Items.Count - MaxSize))
      End If
    End Sub

  End Class

End Namespace
