' A serializable list of working set items looked up by route, compared without regard to case,
' with XML conversion that maps blank input and Nothing to Nothing.
Imports System.Runtime.Serialization

Imports Sydatra.Core.Internals

Namespace Personalization

  <CollectionDataContract(Namespace:="http://schemas.example/v5.2/Core", ItemName:="Item")>
  Public NotInheritable Class WorkingSetItemList
    Inherits List(Of WorkingSetItem)

    Public Function Exists(ByVal route As String) As Boolean
      Return Find(route) IsNot Nothing
    End Function

    Public Function Find(ByVal route As String) As WorkingSetItem
      ' Returns the first match only, so when routes repeat, the later items are not found.
      Return Me.FirstOrDefault(Function(i) String.Equals(i.Route, route, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Shadows Function Remove(ByVal route As String) As Boolean
      Dim wsi As WorkingSetItem = Find(route)
      ' Shadows the base Remove to take a route; returns False when no item has that route.
      Return If(wsi Is Nothing, False, MyBase.Remove(wsi))
    End Function

#Region " XML "

    Friend Shared Function FromXML(ByVal xml As String) As WorkingSetItemList
      Return If(String.IsNullOrWhiteSpace(xml), Nothing, ContractSerializer.FromXML(Of WorkingSetItemList)(xml))
    End Function

    Friend Shared Function ToXML(ByVal obj As WorkingSetItemList) As String
      Return If(obj Is Nothing, Nothing, ContractSerializer.ToXML(obj, False))
    End Function

#End Region

  End Class

End Namespace
