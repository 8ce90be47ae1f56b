' Describes a redirect: alert and error flags plus an optional entity ID, folder ID and URL. The
' IDs are nullable, so a missing ID is kept apart from zero.
Imports System.Runtime.Serialization

Namespace Rules
  <DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services")>
  Public NotInheritable Class RedirectDTO

    <DataMember()> _
    Public Property AllowOnAlert As Boolean

    <DataMember()> _
    Public Property AllowOnError As Boolean

    <DataMember()> _
    Public Property EntityID As Integer?

    <DataMember()> _
    Public Property FolderID As Integer?

    <DataMember()> _
    Public Property URL As String

  End Class
End Namespace
