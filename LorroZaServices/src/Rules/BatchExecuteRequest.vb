' Batch run request carrying a nullable script ID, a script name and a list of entity IDs, with
' the list created empty on construction.
Imports System.Runtime.Serialization

Imports Sydatra.Services.Collections

Namespace Rules
  <DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services")>
  Public NotInheritable Class BatchExecuteRequest

    <DataMember()> _
    Public Property ScriptID As Guid?

    <DataMember()> _
    Public Property ScriptName As String

    <DataMember()> _
    Public Property EntityIDs As New IntegerCollection()

  End Class
End Namespace
