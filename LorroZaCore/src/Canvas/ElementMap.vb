' Dictionary of elements keyed by GUID, with item, key and value names set for the data contract.
' It has friend helpers that convert it to and from XML through ContractSerializer. Blank XML
' reads back as a new empty map, and a null map is written as an empty one.
Imports System.Runtime.Serialization
Imports Sydatra.Core.Internals

Namespace Canvas

    <CollectionDataContract(Namespace:="http://schemas.vendor.example/v6.0.0/canvas", ItemName:="Item", KeyName:="ID",
                            ValueName:="Element")>
    Public NotInheritable Class ElementMap
        Inherits Dictionary(Of Guid, Element)

#Region " Constructors "

        Public Sub New()
            MyBase.New()
        End Sub

#End Region

#Region " Methods "

        Friend Shared Function ToObject(xml As String) As ElementMap
            If String.IsNullOrWhiteSpace(xml) Then Return New ElementMap
            Return ContractSerializer.ToObject(Of ElementMap)(xml)
        End Function

        Friend Shared Function ToXML(obj As ElementMap) As String
            If obj Is Nothing Then obj = New ElementMap()
            Return ContractSerializer.ToXML(obj, False)
        End Function

#End Region

    End Class

End Namespace
