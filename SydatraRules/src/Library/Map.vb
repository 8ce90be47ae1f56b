Namespace Library

    ''' <summary>
    ''' Values of a map defined by define-map, by key; the comparer decides whether keys ignore case.
    ''' </summary>
    Public NotInheritable Class Map
        Inherits Dictionary(Of String, Object)

        Public Sub New(comparer As StringComparer)
            MyBase.New(comparer)
        End Sub

    End Class

End Namespace
