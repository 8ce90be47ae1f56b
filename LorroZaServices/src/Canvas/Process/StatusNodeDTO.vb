' Status node that adds nothing to the shared ID, icon, name and description.
Imports System.Runtime.Serialization

Namespace Canvas.Process
    <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
    Public NotInheritable Class StatusNodeDTO
        Inherits BaseNodeDTO

    End Class
End Namespace
