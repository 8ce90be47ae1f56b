' Serializable list of tag strings, written as repeated Tag elements; it can start empty or copy
' the strings from any sequence.
Imports System.Runtime.Serialization

Namespace Canvas.Forms
    <CollectionDataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services", ItemName:="Tag")>
    Public NotInheritable Class TagCollection
        Inherits List(Of String)

        Sub New()

        End Sub

        Sub New(items As IEnumerable(Of String))

            MyBase.New(items)
        End Sub
    End Class
End Namespace
