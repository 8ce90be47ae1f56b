' List of ActionParameterDTO entries, serialized with each entry as a Parameter element; only an
' empty constructor is offered.
Imports System.ServiceModel
Imports System.Runtime.Serialization

Namespace Canvas

    <CollectionDataContract([Namespace]:="http://schemas.example/v5.3.0/services", ItemName:="Parameter")>
    Public NotInheritable Class ParameterCollection

        Inherits List(Of ActionParameterDTO)

        Public Sub New()
            MyBase.New()
        End Sub

    End Class

End Namespace
