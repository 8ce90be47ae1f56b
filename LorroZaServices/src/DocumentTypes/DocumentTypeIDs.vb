Imports System.Runtime.Serialization

Namespace DocumentTypes

    ''' <summary>
    ''' Used to specify which Document Types to use for a search operation (query or index).
    ''' </summary>
    <CollectionDataContract(Namespace:="http://schemas.garvira.com/v5.3.0/services", ItemName:="ID")>
    Public NotInheritable Class DocumentTypeIDs
        Inherits List(Of Integer)

        ''' <summary>
        ''' Declaring the IEnumerable constructor removes the implicit parameterless one, which the
        ''' serializer needs to rebuild the collection.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(items As IEnumerable(Of Integer))
            MyBase.New(items)
        End Sub

    End Class

End Namespace
