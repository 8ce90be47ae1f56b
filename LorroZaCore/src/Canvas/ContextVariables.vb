' Holds arbitrary values keyed by ID. Lookups ignore case, and entries serialize as Item elements
' carrying ID and Value.
Imports System.Runtime.Serialization

Namespace Canvas

  <CollectionDataContract(ItemName:="Item", KeyName:="ID", ValueName:="Value", [Namespace]:="http://schemas.garvira.com/v6.0.0/canvas")> _
  Public NotInheritable Class ContextVariables
    Inherits Dictionary(Of String, Object)

    Public Sub New()
      MyBase.New(StringComparer.OrdinalIgnoreCase)
    End Sub

  End Class

End Namespace
