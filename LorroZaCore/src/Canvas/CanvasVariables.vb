' Maps names to canvas variables. Lookups ignore case through an ordinal comparer, so "Total" and
' "total" address the same entry.
Imports System.Runtime.Serialization

Namespace Canvas

  ''' <summary>
  ''' Represents a group of canvas variables.
  ''' </summary>
  <CollectionDataContract(ItemName:="Item", KeyName:="Name", ValueName:="Value", [Namespace]:="http://schemas.garvira.com/v6.0.0/canvas")> _
  Public NotInheritable Class CanvasVariables
    Inherits Dictionary(Of String, CanvasVariable)

    Public Sub New()
      MyBase.New(StringComparer.OrdinalIgnoreCase)
    End Sub

  End Class

End Namespace
