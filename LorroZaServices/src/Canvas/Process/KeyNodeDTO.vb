' Key node that adds only a Visited flag to the shared ID, icon, name and description fields.
Imports System.Runtime.Serialization
Imports System.Xml.Serialization

Namespace Canvas.Process
    <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
    Public NotInheritable Class KeyNodeDTO
        Inherits BaseNodeDTO


        <DataMember()>
        Public Property Visited As Boolean
    End Class
End Namespace
