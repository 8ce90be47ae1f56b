' Abstract data contract with the integer ID, icon, name and description shared by key, stage,
' status and decision nodes; it cannot be instantiated itself.
Imports System.Runtime.Serialization
Imports System.Xml.Serialization

Namespace Canvas.Process
    <DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
    Public MustInherit Class BaseNodeDTO


        <DataMember()>
        Public Property ID As Integer

        <DataMember()>
        Public Property Icon As String

        <DataMember()>
        Public Property Name As String

        <DataMember()>
        Public Property Description As String
    End Class
End Namespace
