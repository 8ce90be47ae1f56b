' Single run request: a nullable script ID and a name, optional entity, row and list-extension
' IDs, an event name, and named context values.
Imports System.Runtime.Serialization

Namespace Rules
  <DataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services")>
  Public NotInheritable Class ExecuteRequest

    <DataMember()> _
    Public Property ScriptID As Guid?

    <DataMember()> _
    Public Property ScriptName As String

    <DataMember()> _
    Public Property EntityID As Integer?

    <DataMember()> _
    Public Property RowID As Integer?

    <DataMember()> _
    Public Property ListExtensionID As Integer?

    <DataMember()> _
    Public Property EventName As String

    ''' <summary>
    ''' Starts empty on construction, but deserialization skips constructors, so a message without a
    ''' Context element leaves this Nothing.
    ''' </summary>
    <DataMember()> _
    Public Property Context As New ContextValueCollection()

  End Class
End Namespace
