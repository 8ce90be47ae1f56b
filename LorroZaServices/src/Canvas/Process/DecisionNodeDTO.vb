' Decision node adding a stage ID plus a target stage and target status, carried as full nested
' node objects rather than IDs.
Imports System.Runtime.Serialization
Imports System.Xml.Serialization

Namespace Canvas.Process
    <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
    Public NotInheritable Class DecisionNodeDTO
        Inherits BaseNodeDTO


        <DataMember()>
        Public Property StageID As Integer

        <DataMember()>
        Public Property TargetStage As StageNodeDTO

        <DataMember()>
        Public Property TargetStatus As StatusNodeDTO


    End Class
End Namespace
