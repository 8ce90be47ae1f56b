''' <summary>
''' Carries named tags; the ParamArray constructor copies each entry under its key as text, and a
''' repeated key throws.
''' </summary>
Public Class Message

    Public Sub New()
        'Intentionally empty
    End Sub

    Public Sub New(ParamArray tags As DictionaryEntry())
        For Each tag As DictionaryEntry In tags
            Me.Tags.Add(tag.Key.ToString, tag.Value)
        Next
    End Sub

    Public Property Tags As New Dictionary(Of String, Object)

End Class
