' Serializable list of resource Guids written as Id elements; constructors allow empty creation or
' copying from any Guid sequence.
Imports System.Runtime.Serialization

Namespace Resources

    <CollectionDataContract(Namespace:="http://schemas.garvira.com/v5.3.0/services", ItemName:="Id")>
    Public NotInheritable Class ResourceIdCollection
        Inherits List(Of Guid)

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(items As IEnumerable(Of Guid))
            MyBase.New(items)
        End Sub

    End Class
    
End Namespace
