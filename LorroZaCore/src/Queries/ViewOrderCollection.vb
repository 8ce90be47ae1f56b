' Keeps an ordered list of ViewOrder entries, and Add keeps at most one entry per column id by
' removing any existing one first. Clean drops entries whose column is missing from the design
' map. Clone rebuilds the list from copied entries through the same Add.
Namespace Queries

    <System.Runtime.Serialization.DataContractAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/LorroZa.Core.Queries")>
    Public Class ViewOrderCollection
        Implements IEnumerable(Of ViewOrder)

#Region " Lifecycle "

        Friend Sub New()
            Items = New List(Of ViewOrder)()
        End Sub

#End Region

#Region " Public Methods "

        ''' <summary>
        ''' Replacing moves the column to the end: with orders a and b, adding a new a gives b, a.
        ''' </summary>
        Public Sub Add(ByVal item As ViewOrder)
            Remove(item.Id)
            Items.Add(item)
        End Sub

        Public Function Contains(ByVal colId As String) As Boolean
            For Each order As ViewOrder In Items
                If order.Id.Equals(colId) Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Stops at the first match and returns the result of List.Remove; returns False when no
        ''' entry has that id.
        ''' </summary>
        Public Function Remove(ByVal colId As String) As Boolean
            For Each order As ViewOrder In Items.ToList()
                If order.Id.Equals(colId) Then Return Items.Remove(order)
            Next
            Return False
        End Function

        Public Sub Clear()
            Items.Clear()
        End Sub

        Public Overridable Function GetEnumerator() As IEnumerator(Of ViewOrder) Implements IEnumerable(Of ViewOrder).GetEnumerator
            Return Items.GetEnumerator()
        End Function

        Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

#End Region

#Region " Internal Methods "

        ''' <summary>
        ''' design must not be Nothing, because ContainsKey is called on it; orders for columns not
        ''' in it are removed.
        ''' </summary>
        Friend Sub Clean(ByVal design As IDictionary(Of String, ViewDesignColumn))
            For Each order As ViewOrder In Items.ToList()
                If Not design.ContainsKey(order.Id) Then Items.Remove(order)
            Next
        End Sub

        Friend Function Clone() As ViewOrderCollection
            Dim copy As New ViewOrderCollection()
            For Each order As ViewOrder In Items
                copy.Add(order.Clone())
            Next
            Return copy
        End Function

#End Region

#Region " Private Members "

#Region " Properties "

        <System.Runtime.Serialization.DataMemberAttribute()>
        Private Property Items() As List(Of ViewOrder)

#End Region

#End Region

    End Class

End Namespace
