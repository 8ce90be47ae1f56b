Imports System.Reflection

Namespace Collections

    ''' <summary>
    ''' A list that keeps its items in order and also finds them by key. The key of an item is
    ''' taken by the selector given to the constructor; a derived class built with no selector
    ''' keys its items by their Id property. Items are reached by key or in order, not by index.
    ''' A collection, so that a mapper (AutoMapper) fills it.
    ''' </summary>
    Public Class ListMap(Of TKey, TValue)
        Implements ICollection(Of TValue)

        Private ReadOnly _keySelector As Func(Of TValue, TKey)
        Private ReadOnly _items As New List(Of TValue)
        Private ReadOnly _map As New Dictionary(Of TKey, TValue)

        Public Sub New(keySelector As Func(Of TValue, TKey))
            If keySelector Is Nothing Then Throw New ArgumentNullException(NameOf(keySelector))
            _keySelector = keySelector
        End Sub

        Protected Sub New()
            _keySelector = AddressOf GetIdKey
        End Sub

        Public ReadOnly Property Count As Integer Implements ICollection(Of TValue).Count
            Get
                Return _items.Count
            End Get
        End Property

        ''' <summary>
        ''' Adds the item at the end; a second item under the same key is refused.
        ''' </summary>
        Public Sub Add(item As TValue) Implements ICollection(Of TValue).Add
            _map.Add(_keySelector(item), item)
            _items.Add(item)
        End Sub

        Public Function Remove(item As TValue) As Boolean Implements ICollection(Of TValue).Remove
            If Not _items.Remove(item) Then Return False
            _map.Remove(_keySelector(item))
            Return True
        End Function

        Public Sub Clear() Implements ICollection(Of TValue).Clear
            _items.Clear()
            _map.Clear()
        End Sub

        Public Function Contains(item As TValue) As Boolean Implements ICollection(Of TValue).Contains
            Return _items.Contains(item)
        End Function

        Public Sub CopyTo(array As TValue(), arrayIndex As Integer) Implements ICollection(Of TValue).CopyTo
            _items.CopyTo(array, arrayIndex)
        End Sub

        Private ReadOnly Property IsReadOnly As Boolean Implements ICollection(Of TValue).IsReadOnly
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Returns the item stored under the key, or Nothing when there is none.
        ''' </summary>
        Public Function GetValue(key As TKey) As TValue
            Dim value As TValue = Nothing
            If key IsNot Nothing Then _map.TryGetValue(key, value)
            Return value
        End Function

        Public Function ContainsKey(key As TKey) As Boolean
            Return key IsNot Nothing AndAlso _map.ContainsKey(key)
        End Function

        Public Function GetEnumerator() As IEnumerator(Of TValue) Implements IEnumerable(Of TValue).GetEnumerator
            Return _items.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        Private Shared Function GetIdKey(item As TValue) As TKey
            Dim prop As PropertyInfo = item.GetType().GetProperty("Id", BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
            If prop Is Nothing Then Throw New InvalidOperationException(String.Format("{0} has no Id property to key it by.", item.GetType().Name))
            Return CType(prop.GetValue(item), TKey)
        End Function

    End Class

End Namespace
