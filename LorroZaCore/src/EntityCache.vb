''' <summary>
''' Memoizes entity lookups within one cache instance: entities by Id, and ancestors reached from a
''' source entity either by a fixed number of parent steps or by matching the type's custom ID.
''' Every ancestor walk goes through GetParent, which uses the Id cache, so each entity that is
''' found is loaded only once. No member removes entries.
''' </summary>
Public NotInheritable Class EntityCache

  Private ReadOnly EntMap As New Dictionary(Of String, EntityBase)()
  Private ReadOnly Entities As New Dictionary(Of Int32, EntityBase)()

  Public Sub New()
  End Sub

  Public Sub Add(ent As EntityBase)
    ' A Nothing result is not stored, so a lookup that found nothing is tried again on the next
    ' request.
    If ent Is Nothing Then Exit Sub
    Me.Entities(ent.Id) = ent
  End Sub

  Public Function GetEntity(id As Int32) As EntityBase
    Dim ent As EntityBase = Nothing
    If Not Me.Entities.TryGetValue(id, ent) Then
      ent = EntityBase.Load(id)
      Me.Add(ent)
    End If
    Return ent
  End Function
  Public Function GetEntity(srcID As Int32, depth As Int32) As EntityBase

    If depth <= 0 Then
      Return Me.GetEntity(srcID)
    End If

    ' The two key kinds use different separators. Source 42 with depth 2 gives "42#2", while
    ' custom ID "2" gives "42/2", so the two lookups cannot collide.
    Dim key = EntityCache.GetKey(srcID, depth)
    Dim result As EntityBase = Nothing

    If Not Me.EntMap.TryGetValue(key, result) Then

      result = Me.GetEntity(srcID)

      ' Depth 2 from entity 42 returns its grandparent. Running out of parents first yields
      ' Nothing, which is not cached.
      While (result IsNot Nothing AndAlso depth > 0)
        result = Me.GetParent(result)
        depth -= 1
      End While

      If result IsNot Nothing Then
        Me.EntMap(key) = result
      End If

    End If

    Return result
  End Function

  Public Function GetEntity(srcID As Int32, customID As String) As EntityBase

    If String.IsNullOrWhiteSpace(customID) Then
      Return Me.GetEntity(srcID)
    End If

    Dim key = EntityCache.GetKey(srcID, customID)
    Dim result As EntityBase = Nothing

    If Not Me.EntMap.TryGetValue(key, result) Then
      result = Me.GetEntity(srcID)
      While (result IsNot Nothing)
        ' The source entity itself is checked first, and the comparison ignores case. If nothing
        ' up the chain matches, the result is Nothing.
        If String.Equals(result.Type.CustomId, customID, StringComparison.OrdinalIgnoreCase) Then
          Me.EntMap(key) = result
          Exit While
        End If
        result = Me.GetParent(result)
      End While
    End If

    Return result

  End Function

  Private Function GetParent(ent As EntityBase) As EntityBase
    If Not ent.HasParent() Then
      Return Nothing
    End If
    Dim pid = ent.GetParentID().Value
    Return Me.GetEntity(pid)
  End Function

  Private Shared Function GetKey(srcID As Int32, customID As String) As String
    Return srcID & "/" & customID
  End Function

  Private Shared Function GetKey(srcID As Int32, depth As Int32) As String
    Return srcID & "#" & depth
  End Function

End Class
