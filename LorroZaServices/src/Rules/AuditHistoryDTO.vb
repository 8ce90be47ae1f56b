' Wraps an audit entry list with its own Count member, and nothing here keeps Count equal to
' Items.Count.
Imports System.Runtime.Serialization

Namespace Rules

  <DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services")>
  Public NotInheritable Class AuditHistoryDTO

    <DataMember()> _
    Public Property Count As Integer

    <DataMember()> _
    Public Property Items As AuditEntryListDTO

  End Class
End Namespace
