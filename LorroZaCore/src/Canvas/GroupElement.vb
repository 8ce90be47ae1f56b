Imports System.Runtime.Serialization

Namespace Canvas

    ''' <summary>
    ''' An element that groups other elements of the document; its attributes name the grouped
    ''' elements by ID.
    ''' </summary>
    <DataContract([Namespace]:="http://schemas.example/v6.0.0/canvas")>
    Public NotInheritable Class GroupElement
        Inherits Element

        ''' <summary>
        ''' Points the attributes at the elements' new IDs after the document's elements were
        ''' given new ones (old ID to new ID, as text).
        ''' </summary>
        Friend Sub UpdateIDs(map As Dictionary(Of String, String))
            For Each key In Me.Attributes.Keys.ToList()
                Dim value As String = Me.Attributes(key)
                If String.IsNullOrEmpty(value) Then Continue For
                For Each kv In map
                    value = value.Replace(kv.Key, kv.Value)
                Next
                Me.Attributes(key) = value
            Next
        End Sub

    End Class

End Namespace
