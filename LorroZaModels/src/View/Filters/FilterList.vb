' Defines a list of label and value pairs, which Filter uses for its operator, value,
' scalar-function and auto-value choices.
Namespace View.Filters

    Public Class FilterList
        Inherits List(Of FilterListItem)

    End Class

    Public Class FilterListItem

        Public Property Label As String

        Public Property Value As Object

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Sets both fields in one call; FilterUtil builds its operator and list-value entries this
        ''' way.
        ''' </summary>
        Public Sub New(label As String, value As Object)
            Me.Label = label
            Me.Value = value
        End Sub

    End Class
End Namespace
