' Child set of an entity that keeps each child's ParentID in step. Adding rejects a child that
' already has a parent, and a successful removal clears the child's parent.
Imports Sydatra.Data.Collections

Public NotInheritable Class EntityCollection
  Inherits SetCollection(Of EntityBase, EntityBase)

  Protected Sub New()
  End Sub

  Friend Sub New(parent As EntityBase)
    MyBase.New(parent)
  End Sub

  Public Overloads Sub Add(child As EntityBase)
    If child.HasParent() Then
      Throw New InvalidOperationException("The Entity is already a child of another Entity.")
    End If
    Me.Items.Add(child)
    child.SetParent(Me.Parent)
  End Sub

  Public Overloads Function Remove(child As EntityBase) As Boolean
    If Me.Items.Remove(child) Then
      child.SetParent(Nothing)
      Return True
    End If
    Return False
  End Function

End Class
