' String-keyed bag of object values, serialized as Item elements with ID and Value children. The
' KnownType list lets the serializer write and read values that are lists of booleans, dates,
' decimals, integers, longs or strings.
Imports System.Runtime.Serialization

Namespace Rules
  <KnownType(GetType(List(Of Boolean)))>
  <KnownType(GetType(List(Of Date)))>
  <KnownType(GetType(List(Of Decimal)))>
  <KnownType(GetType(List(Of Integer)))>
  <KnownType(GetType(List(Of Long)))>
  <KnownType(GetType(List(Of String)))>
  <CollectionDataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services", ItemName:="Item", KeyName:="ID", ValueName:="Value")>
  Public NotInheritable Class ContextValueCollection
    Inherits Dictionary(Of String, Object)

    Public Sub New()
      MyBase.New()
    End Sub

    Public Sub New(dictionary As IDictionary(Of String, Object))
      MyBase.New(dictionary)
    End Sub

    ''' <summary>
    ''' Adds each pair in turn through Add, so a duplicate or Nothing key throws rather than
    ''' overwriting an earlier entry.
    ''' </summary>
    Public Sub New(pairs As IEnumerable(Of KeyValuePair(Of String, Object)))
      MyBase.New()
      For Each item As KeyValuePair(Of String, Object) In pairs
        Me.Add(item.Key, item.Value)
      Next
    End Sub

  End Class

End Namespace
