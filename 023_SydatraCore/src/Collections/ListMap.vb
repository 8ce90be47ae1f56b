Imports System.Collections.ObjectModel
Imports System.Reflection

Namespace Collections

    ''' <summary>
    ''' A list that keeps its items in order and also finds them by key. The key of an item is
    ''' taken by the selector given to the constructor; a derived class built with no selector
    ''' keys its items by their Id property.
    ''' </summary>
    Public Class ListMap(Of TKey, TValue)
        Inherits Collection(Of TValue)

        Private ReadOnly _keySelector As Func(Of TValue, TKey)
        Private ReadOnly _map As New Dictionary(Of TKey, TValue)

        Public Sub New(keySelector As Func(Of TValue, TKey))
            If keySelector Is Nothing Then Throw New ArgumentNullException(NameOf(keySelector))
            _keySelector = keySelector
        End Sub

        Protected Sub New()
            _keySelector = AddressOf GetIdKey
        End Sub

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

        Protected Overrides Sub InsertItem(index As Integer, item As TValue)
            ' A second item under the same key is refused, so the list and the map stay alike.
            _map.Add(_keySelector(item), item)
            MyBase.InsertItem(index, item)
        End Sub

        Protected Overrides Sub SetItem(index As Integer, item As TValue)
            Dim key As TKey = _keySelector(item)
            Dim oldKey As TKey = _keySelector(Me.Items(index))
            If Not EqualityComparer(Of TKey).Default.Equals(key, oldKey) AndAlso _map.ContainsKey(key) Then
                Throw New ArgumentException(String.Format("An item with the key '{0}' is already in the list.", key))
            End If
            _map.Remove(oldKey)
            _map.Add(key, item)
            MyBase.SetItem(index, item)
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            _map.Remove(_keySelector(Me.Items(index)))
            MyBase.RemoveItem(index)
        End Sub

        Protected Overrides Sub ClearItems()
            _map.Clear()
            MyBase.ClearItems()
        End Sub

        Private Shared Function GetIdKey(item As TValue) As TKey
            Dim prop As PropertyInfo = item.GetType().GetProperty("Id", BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
            If prop Is Nothing Then Throw New InvalidOperationException(String.Format("{0} has no Id property to key it by.", item.GetType().Name))
            Return CType(prop.GetValue(item), TKey)
        End Function

    End Class

End Namespace
