' Rule-execution result contract carrying alerts, errors and context; Context starts as an empty
' collection only when constructed in code, not when deserialized.
Imports Sydatra.Services.Rules
Imports System.Runtime.Serialization

Namespace Rules

    <DataContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
    Public NotInheritable Class ExecuteResult
        <DataMember()>
        Public Property Alerts As ScriptAlerts

        <DataMember()>
        Public Property Errors As ScriptErrors

        <DataMember()>
        Public Property Context As New ContextCollection()

    End Class

End Namespace
