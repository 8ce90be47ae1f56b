' A serializable list of EntityChange whose elements are written as Change. It is built empty, or
' as a copy of a sequence, which must not be Nothing.
Imports Sydatra.Services
Imports System.Runtime.Serialization
Imports System.Collections.Generic

Namespace Rules
  <CollectionDataContract(Namespace:="http://schemas.example/v5.3.0/services", ItemName:="Change")>
  Public NotInheritable Class EntityChanges
    Inherits List(Of EntityChange)

    Public Sub New()
      MyBase.New
    End Sub

    Public Sub New(items As IEnumerable(Of EntityChange))
      MyBase.New(items)
    End Sub
  End Class
End Namespace
