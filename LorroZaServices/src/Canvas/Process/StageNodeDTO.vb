' Stage node that adds an integer KeyID and a Visited flag to the shared node fields.
Imports System.Runtime.Serialization
Imports System.Xml.Serialization

Namespace Canvas.Process
    <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
    Public NotInheritable Class StageNodeDTO
        Inherits BaseNodeDTO

        <DataMember()>
        Public Property KeyID As Integer

        <DataMember()>
        Public Property Visited As Boolean
    End Class
End Namespace
