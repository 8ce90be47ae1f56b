' Snapshots the name, effective icon and tags of an entity and each of its ancestors at
' construction. Later it walks the current chain again and compares it with that snapshot to
' report what changed. Both walks follow GetParent, so ancestors are loaded again from storage
' each time.
Imports LorroZa.Core.Tags
Imports LorroZa.Services.Rules

Public NotInheritable Class EntityState

  Private ReadOnly Target As EntityBase
  Private ReadOnly InfoMap As New Dictionary(Of Integer, EntityInfo)()

  Public Sub New(target As EntityBase)
    Me.Target = target
    Me.Populate()
  End Sub

  ''' <summary>
  ''' When nothing changed, any EntityChanges already on the response are left as they were.
  ''' </summary>
  Public Sub AddChanges(rsp As ScriptResponse)
    Dim changes = Me.GetChanges()
    If changes.Count > 0 Then
      rsp.EntityChanges = changes
    End If
  End Sub

  Public Function GetChanges() As EntityChanges

    Dim changes As EntityChanges = New EntityChanges()

    Dim Current As EntityBase = Me.Target
    While Current IsNot Nothing

      Dim curInfo As EntityInfo = Nothing
      If Me.InfoMap.TryGetValue(Current.Id, curInfo) Then

        Dim newInfo = New EntityInfo(Current)
        Dim iconChanged = Not String.Equals(newInfo.Icon, curInfo.Icon)
        Dim nameChanged = Not String.Equals(newInfo.Name, curInfo.Name)
        Dim tagsChanged = Not newInfo.Tags.SetEquals(curInfo.Tags)
        ' A name or icon difference marks the change IsEntity, and a tag difference marks it
        ' IsExplorer. An entity whose tags alone changed has only IsExplorer set.
        Dim changed = iconChanged OrElse nameChanged OrElse tagsChanged
        If changed Then

          Dim change As New EntityChange() With {
            .ID = Current.Id,
            .Icon = newInfo.Icon,
            .Name = newInfo.Name,
            .IsEntity = iconChanged OrElse nameChanged,
            .IsExplorer = tagsChanged
          }

          changes.Add(change)

        End If

      Else

        ' An entity that is on the current chain but absent from the snapshot, for example after a
        ' move under a new parent, is reported with both flags set.
        Dim change As New EntityChange() With {
          .IsEntity = True,
          .IsExplorer = True
        }

        changes.Add(change)

      End If

      Current = Current.GetParent()
    End While

    Return changes

  End Function

  Private Sub Populate()
    Dim Current As EntityBase = Me.Target
    While Current IsNot Nothing
      Dim info As New EntityInfo(Current)
      Me.InfoMap(Current.Id) = info
      Current = Current.GetParent()
    End While
  End Sub

  Private NotInheritable Class EntityInfo

    Friend ReadOnly Icon As String
    Friend ReadOnly Name As String
    Friend ReadOnly Tags As TagSet

    Friend Sub New(ent As EntityBase)
      Me.Name = ent.Name
      Me.Icon = ent.GetIcon()
      Me.Tags = New TagSet(ent.Tags)
    End Sub

  End Class

End Class
