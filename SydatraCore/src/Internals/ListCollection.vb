' Ordered collection of persistable children with integer Ids, held in a protected list that
' subclasses fill. Lookups go by reference or by Id, and enumeration walks the list directly.
Namespace Internals
   Public MustInherit Class ListCollection(Of PT As IPersistable(Of Integer), CT As IPersistable(Of Integer))
      Implements IEnumerable(Of CT)

#Region " Properties "

      Public ReadOnly Property Count As Integer
         Get
            Return Items.Count
         End Get
      End Property

      Default Public ReadOnly Property Item(index As Integer) As CT
         Get
            Return Items.Item(index)
         End Get
      End Property

      ''' <summary>
      ''' Starts as an empty List in both constructors; the protected setter lets subclasses replace
      ''' it.
      ''' </summary>
      Protected Property Items As IList(Of CT)

      Protected Property Parent As PT

#End Region

#Region " Constructors "

      Protected Sub New()
         MyBase.New
         Items = New List(Of CT)
      End Sub

      Protected Sub New(parent As PT)
         MyBase.New
         Items = New List(Of CT)
         Me.Parent = parent
      End Sub

#End Region

#Region " Methods "

      ''' <summary>
      ''' Removes the child from the list and, only if it was there, deletes it through its own
      ''' Delete. Returns whether anything was removed.
      ''' </summary>
      Public Function Delete(child As CT) As Boolean
         If Items.Remove(child) Then
            child.Delete()
            Return True
         End If
         Return False
      End Function

      Public Function Contains(child As CT) As Boolean
         Return Items.Contains(child)
      End Function

      Public Function ContainsID(childID As Integer) As Boolean
         Return (IndexOfID(childID) <> -1)
      End Function

      Public Function IndexOf(child As CT) As Integer
         Return Items.IndexOf(child)
      End Function

      ''' <summary>
      ''' Linear scan that returns the first position whose Id matches, or -1; ContainsID and
      ''' GetItem build on it.
      ''' </summary>
      Public Function IndexOfID(childID As Integer) As Integer
         For i As Integer = 0 To Items.Count - 1
            If (Items.Item(i).Id = childID) Then Return i
         Next
         Return -1
      End Function

      Public Function GetItem(childID As Integer) As CT
         Dim index As Integer = IndexOfID(childID)
         ' An unknown Id gives Nothing rather than an exception, unlike the list indexer, which
         ' throws for an out-of-range position.
         If index < 0 Then Return Nothing Else Return Me.Item(index)
      End Function

      Private Function GetEnumerator() As IEnumerator(Of CT) Implements IEnumerable(Of CT).GetEnumerator
         Return Items.GetEnumerator()
      End Function

      Private Function IEnumerable_GetEnumerator() As System.Collections.IEnumerator Implements IEnumerable.GetEnumerator
         Return Me.GetEnumerator()
      End Function

#End Region

   End Class
End Namespace
