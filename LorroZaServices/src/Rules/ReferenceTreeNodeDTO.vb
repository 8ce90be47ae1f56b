' Tree of reference nodes, each with an ID, type, name, category and child nodes. The children are
' held in a ReferenceTreeNodeCollection written as Node elements, so trees can nest to any depth.
Imports System.Runtime.Serialization

Namespace Rules
  <DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services")>
  Public NotInheritable Class ReferenceTreeNodeDTO

    ''' <summary>
    ''' Order fixes the element sequence as ID, Type, Name, Category, Children. Without it the
    ''' serializer would sort alphabetically and put Category first.
    ''' </summary>
    <DataMember(Order:=1)>
    Public Property ID As String

    <DataMember(Order:=2)>
    Public Property Type As String

    <DataMember(Order:=3)>
    Public Property Name As String

    <DataMember(Order:=4)>
    Public Property Category As String

    <DataMember(Order:=5)>
    Public Property Children As New ReferenceTreeNodeCollection()

  End Class

  <CollectionDataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services", ItemName:="Node")>
  Public NotInheritable Class ReferenceTreeNodeCollection
    Inherits List(Of ReferenceTreeNodeDTO)

    Public Sub New()
      MyBase.New()
    End Sub

    Public Sub New(items As IEnumerable(Of ReferenceTreeNodeDTO))
      MyBase.New(items)
    End Sub

  End Class
End Namespace
