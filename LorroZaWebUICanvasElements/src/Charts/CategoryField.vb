Namespace Charts

    ''' <summary>
    ''' A field that a chart groups its values by.
    ''' </summary>
    Public Class CategoryField
        Inherits Field

        Public Property NullValue As String

        Public Property SortAscending As Boolean = True

    End Class

End Namespace
