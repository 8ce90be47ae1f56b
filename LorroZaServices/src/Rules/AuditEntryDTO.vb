' Serializable audit records: each AuditEntryDTO holds one entry's ID, date and user, and
' AuditEntryListDTO carries them as repeated Entry elements.
Imports System.Runtime.Serialization

Namespace Rules
  <DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services")>
  Public NotInheritable Class AuditEntryDTO

    <DataMember()> _
    Public Property AuditID As Long

    <DataMember()> _
    Public Property AuditDate As DateTime

    <DataMember()> _
    Public Property UserName As String

  End Class

  <CollectionDataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services", ItemName:="Entry")> _
  Public NotInheritable Class AuditEntryListDTO
    Inherits List(Of AuditEntryDTO)

    Public Sub New()
      MyBase.New()
    End Sub

    ''' <summary>
    ''' Copies the given entries into the new list, so later changes to the source sequence are not
    ''' reflected.
    ''' </summary>
    Public Sub New(items As IEnumerable(Of AuditEntryDTO))
      MyBase.New(items)
    End Sub

  End Class
End Namespace
