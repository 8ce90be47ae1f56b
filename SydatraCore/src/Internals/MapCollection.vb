' Collection of link objects of type RT, each tying the parent to one child, held in a dictionary
' keyed by the child's Id. The indexer, Contains and Remove use only that Id, so a child is
' matched by Id and not by reference. Enumeration yields the link objects in the dictionary's
' order, which is not guaranteed to be insertion order.
Namespace Internals
   Public MustInherit Class MapCollection(Of RT As MapCollectionItem(Of RT, PT, CT), PT As IPersistable(Of Integer), CT As IPersistable(Of Integer))
      Implements IEnumerable(Of RT)

#Region " Properties "

      Public ReadOnly Property Count As Integer
         Get
            Return Items.Count
         End Get
      End Property

      ''' <summary>
      ''' Returns Nothing when no link exists for the child.
      ''' </summary>
      Default Public ReadOnly Property Item(child As CT) As RT
         Get
            Dim result As RT = Nothing
            Items.TryGetValue(child.Id, result)
            Return result
         End Get
      End Property

      Protected Property Items As IDictionary(Of Integer, RT)

      Protected Property Parent As PT

#End Region

#Region " Constructors "

      Protected Sub New()
         MyBase.New
         Items = New Dictionary(Of Integer, RT)
      End Sub

      Protected Sub New(parent As PT)
         MyBase.New
         Items = New Dictionary(Of Integer, RT)
         Me.Parent = parent
      End Sub

#End Region

#Region " Methods "

      Public Overridable Function Remove(child As CT) As Boolean
         Return Remove(child.Id)
      End Function

      ''' <summary>
      ''' Removes the entry first, then deletes the link object through its Delete; the child serves
      ''' only as the key. Returns False for an unknown Id.
      ''' </summary>
      Public Overridable Function Remove(childId As Integer) As Boolean
         Dim item As RT = Nothing
         If Items.TryGetValue(childId, item) Then
            Items.Remove(childId)
            item.Delete()
            Return True
         End If
         Return False
      End Function

      Public Overridable Function Contains(child As CT) As Boolean
         Return Items.ContainsKey(child.Id)
      End Function

      Public Overridable Function ContainsId(childId As Integer) As Boolean
         Return Items.ContainsKey(childId)
      End Function

      Public Overridable Function GetEnumerator() As IEnumerator(Of RT) Implements IEnumerable(Of RT).GetEnumerator
         Return Items.Values.GetEnumerator
      End Function

      Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
         Return Me.GetEnumerator
      End Function

#End Region

   End Class
End Namespace
