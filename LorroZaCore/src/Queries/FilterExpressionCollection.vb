' Holds filter expressions in insertion order and exposes them only for adding, counting and
' enumeration; items are not checked, so null or duplicate entries are kept.
Namespace Queries

    Public NotInheritable Class FilterExpressionCollection
        Implements IEnumerable(Of FilterExpression)

        Private ReadOnly _items As New List(Of FilterExpression)

        Public ReadOnly Property Count() As Integer
            Get
                Return _items.Count
            End Get
        End Property

        ''' <summary>
        ''' Friend, so only code in this assembly creates collections.
        ''' </summary>
        Friend Sub New()
        End Sub

        Public Sub Add(ByVal item As FilterExpression)
            _items.Add(item)
        End Sub

        Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of FilterExpression) Implements System.Collections.Generic.IEnumerable(Of FilterExpression).GetEnumerator
            Return _items.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

    End Class

End Namespace
