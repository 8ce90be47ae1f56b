' Concrete element with no members of its own beyond those ElementDTO and ComponentDTO supply,
' serialized under the name Group.
Imports System.ServiceModel
Imports System.Runtime.Serialization

Namespace Canvas

    <DataContract(Name:="Group", [Namespace]:="http://schemas.example/v5.3.0/services")>
    Public NotInheritable Class GroupDTO

        Inherits ElementDTO

        Public Sub New()
            MyBase.New()
        End Sub

    End Class

End Namespace
