' Base class for a parent's collection of persistable children held in a set. Subclasses fill the
' set and may replace it through the protected Items property. Enumeration, Count and Contains all
' read whatever set Items currently holds.
Imports System.Collections.Generic

Namespace Internals
Public MustInherit Class SetCollection(Of PT As IPersistable(Of Integer), CT As IPersistable(Of Integer))
  Implements IEnumerable(Of CT)

#Region " Fields "

  Private _Items As ISet(Of CT)
  Private _Parent As PT

#End Region

#Region " Properties "

  Public ReadOnly Property Count() As Integer
    Get
      Return Items.Count
    End Get
  End Property


  Protected Property Items As ISet(Of CT)
    Get
      Return _Items
    End Get
    Set(ByVal value As ISet(Of CT))
      _Items = value
    End Set
  End Property


  Protected Property Parent() As PT
    Get
      Return _Parent
    End Get
    Set(ByVal value As PT)
      _Parent = value
    End Set
  End Property

#End Region


#Region " Construction "

  ''' <summary>
  ''' Leaves Parent unset, so subclasses can assign it later through the protected setter.
  ''' </summary>
  Protected Sub New()
    Items = New HashSet (Of CT)
  End Sub


  Protected Sub New (ByVal parent As PT)
    Items = New HashSet (Of CT)
    Me.Parent = parent
  End Sub

#End Region


#Region " Methods "

  Public Function Contains (ByVal child As CT) As Boolean
    Return Items.Contains (child)
  End Function

  ''' <summary>
  ''' The child's own Delete runs only when the child was actually in the set. A second call with
  ''' the same child returns False and does nothing.
  ''' </summary>
  Public Overridable Function Delete (ByVal child As CT) As Boolean
    If Items.Remove (child) Then
      child.Delete()
      Return True
    End If
    Return False
  End Function


  Friend Function GetEnumerator() As IEnumerator (Of CT)
    Return Items.GetEnumerator()
  End Function


  Private Function IEnumerable_GetEnumerator() As IEnumerator (Of CT) Implements IEnumerable (Of CT).GetEnumerator
    Return GetEnumerator()
  End Function


  Private Function IEnumerable_GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
    Return GetEnumerator()
  End Function

#End Region

End Class
End Namespace
